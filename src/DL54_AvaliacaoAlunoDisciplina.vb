''' <summary>
''' Holds one student's record in one discipline, including saved evaluations for several moments.
''' ToAvalMomento narrows it to a single moment: it uses the saved efficacy for that moment, or
''' otherwise derives one from the previous and current proposals through Calcular.
''' </summary>
Public Class DL54_AvaliacaoAlunoDisciplina
    Public Property Aluno As DL54_Aluno
    Public Property Disciplina As DL54_Disciplina
    Public Property NomeDisciplina As String
    Public Property Avaliacoes As New List(Of DL54_AvaliacaoMedidasMomento)
    Public Property Situacao As String
    Public Property DataSituacao As String
    Public Property PropostaAnterior As String
    Public Property PropostaAtual As String
    Public Property IsMatriculado As Boolean

    Public Function ToAvalMomento(idMomento As Integer) As DL54_AvaliacaoAlunoDisciplinaMomento
        ' recuperar o momento
        Dim m = New DL54_AvaliacaoAlunoDisciplinaMomento()
        m.Aluno = Aluno
        m.Disciplina = Disciplina
        m.PropostaAnterior = PropostaAnterior
        m.PropostaAtual = PropostaAtual

        ' Moments are matched as strings, so an idMomento of 2 finds only a saved entry whose
        ' MomentoAvaliacao is "2".
        Dim sIdMomento As String = idMomento.ToString()

        Dim aval As New DL54_AvaliacaoMedidasMomento() With {.MomentoAvaliacao = sIdMomento}
        Dim avalSalva = Avaliacoes.Find(Function(x) x.MomentoAvaliacao = sIdMomento)
        If avalSalva IsNot Nothing Then
            aval.EficaciaMedidas = avalSalva.EficaciaMedidas
            aval.Obs = avalSalva.Obs
        End If
        ' A missing or NaoAvaliado (Id 0) efficacy is recalculated, while a saved rating such as
        ' NaoAplicavel is kept. Calcular may still leave it Nothing when a proposal is blank or
        ' unreadable.
        If aval.EficaciaMedidas Is Nothing OrElse aval.EficaciaMedidas.Id = DL54_AvaliacaoMedidas.NaoAvaliado.Id Then
            aval.Calcular(m.PropostaAnterior, m.PropostaAtual)
        End If

        m.Avaliacao = aval

        Return m
    End Function

End Class
