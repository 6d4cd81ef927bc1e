''' <summary>
''' Holds one moment of a student's discipline evaluation, as built by
''' DL54_AvaliacaoAlunoDisciplina.ToAvalMomento.
''' </summary>
Public Class DL54_AvaliacaoAlunoDisciplinaMomento
    Public Property Aluno As DL54_Aluno
    Public Property Disciplina As DL54_Disciplina
    Public Property Avaliacao As DL54_AvaliacaoMedidasMomento
    Public Property PropostaAnterior As String
    Public Property PropostaAtual As String

    Public Function TemObsSemAvaliacao() As Boolean
        ' Returns False when no evaluation is attached.
        Return Avaliacao IsNot Nothing AndAlso Avaliacao.TemObsSemAvaliacao()
    End Function
End Class
