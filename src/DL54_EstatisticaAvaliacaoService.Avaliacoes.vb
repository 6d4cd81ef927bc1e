Partial Public Class DL54_EstatisticaAvaliacaoService

    ''' <summary>
    ''' The school year's DL54 effectiveness ratings, narrowed to the given students and class. The
    ''' school-year id (idAno) narrows later, in GetAvaliacoesMomento.
    ''' </summary>
    Private Function GetAvaliacoes(app As InovarMais.Core.Shared.AppItem, anoLetivo As Integer, idsAlunos As List(Of Integer), idTurma As Integer?, idAno As Integer?) As List(Of DL54_EstatisticaAvaliacao)

        ' The API gets an empty user, and only app narrows the records it lists.
        Dim api = New InovarMais.Avaliacoes.V3.API("", app)
        ' Only the DL54_EficaciaMedidas activity is read, and a null idsAlunos or idTurma keeps
        ' every record. Student ids in the records are strings, so they go through CInteger first,
        ' while the class is compared as text, so idTurma 1 matches Turma "1".
        Dim avalsApi = api.ListarAvaliacoesDoAnoLetivoEActividades(anoLetivo, {InovarMais.Avaliacoes.TiposDeAvaliacaoAPI.DL54_EficaciaMedidas.ToString}).
            Where(Function(x) (idsAlunos Is Nothing OrElse idsAlunos.Contains(InovarServices.EnsinoBasico.UtilService.CInteger(x.Aluno))) AndAlso
                              (idTurma Is Nothing OrElse x.Turma = idTurma.Value.ToString)).ToList

        ' Classes are looked up once for each distinct class among the records.
        Dim hashTurmas = GetHashTurmas(app, avalsApi.Select(Function(x) x.Turma).Distinct.ToList)
        Dim hashDisciplinas = BuildDisciplinasFromJson(app, avalsApi)

        ' The key is the student id as text, so it matches each record's string Aluno. A student
        ' found in two classes keeps the class visited last.
        Dim alunos As New Dictionary(Of String, DL54_Aluno)
        For Each turma In hashTurmas.Values
            For Each a In DL54_Service_PorAplicacao.GetAlunosTurma(turma.App, turma.IdTurma)
                alunos(a.IdAluno.ToString) = New DL54_Aluno(a.IdAluno, a.Nome, a.Processo) With {.NumeroOrdem = a.NumeroOrdem, .DadosTurma = turma}
            Next
        Next

        ' Records whose class or student was not found are dropped. A NotaValor that CInteger
        ' cannot convert reaches FromID as 0.
        Return avalsApi.Where(Function(x) hashTurmas.ContainsKey(x.Turma) AndAlso alunos.ContainsKey(x.Aluno)).Select(Function(x) New DL54_EstatisticaAvaliacao With {
            .Aluno = alunos(x.Aluno),
            .Turma = hashTurmas(x.Turma),
            .Disciplina = hashDisciplinas(x.Disciplina),
            .Avaliacao = New DL54_AvaliacaoMedidasMomento With {
                .MomentoAvaliacao = x.Momento,
                .EficaciaMedidas = DL54_AvaliacaoMedidas.FromID(InovarServices.EnsinoBasico.UtilService.CInteger(x.NotaValor, 0))}}).ToList

    End Function

End Class
