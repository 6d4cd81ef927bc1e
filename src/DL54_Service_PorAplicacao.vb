''' <summary>
''' Subjects, students and classes read from the regular or the vocational services, by application.
''' </summary>
Public Class DL54_Service_PorAplicacao

    ''' <summary>
    ''' This takes the subjects available for evaluation in the class, with the third argument
    ''' False, and keeps only the id, option group, type and short name.
    ''' </summary>
    Public Shared Function GetDisciplinasTurma(app As InovarMais.Core.Shared.AppItem, idTurma As Integer) As List(Of DL54_DisciplinaComNome)
        Return DL54_AvaliacaoMedidasService.GetDisciplinasParaAvaliar(app, idTurma, False).Select(Function(o) New DL54_DisciplinaComNome With {
            .Disciplina = New DL54_Disciplina(o.IDDisciplina, o.IDGrupoOpcaoDisciplinar, o.IdTipo), .Sigla = o.Sigla}).ToList
    End Function

    ''' <summary>
    ''' IdAnoAluno takes each student's own school-year id, which can differ from the class's.
    ''' </summary>
    Public Shared Function GetAlunosTurma(app As InovarMais.Core.Shared.AppItem, idTurma As Integer) As List(Of DL54_TurmaAluno)
        Return InovarServices.API.Turmas.TurmaService.GetAlunosTurma(idTurma, app).Select(Function(a) New DL54_TurmaAluno With {
            .IdAluno = a.Id, .Nome = a.Nome, .Processo = a.Processo, .NumeroOrdem = a.NumeroOrdem, .IdAnoAluno = a.IdAno}).ToList
    End Function

    ''' <summary>
    ''' Each student's class in the school year, keyed by student id; vocational classes only when asked.
    ''' </summary>
    Public Shared Function GetTurmasAlunos(idsAlunos As List(Of Integer), anoLetivo As Integer, incluirProfissional As Boolean) As Dictionary(Of Integer, DL54_TurmaAluno)
        ' Regular classes are always kept, and other applications only when incluirProfissional is
        ' true. NomeAno is left empty, and the class's Nome becomes NomeTurmaComAno.
        Return InovarServices.EnsinoBasico.AlunoService.DaTurmasDosAlunos(idsAlunos, anoLetivo).
            Where(Function(x) incluirProfissional OrElse x.Value.Aplicacao = InovarMais.Core.Shared.AppItem.Regular).
            ToDictionary(Function(x) x.Key, Function(x) New DL54_TurmaAluno With {
                .IdAluno = x.Key, .IdAnoAluno = x.Value.IdAno,
                .DadosTurma = New DL54_Turma(x.Value.Aplicacao, x.Value.IdAno, "", x.Value.Id, x.Value.Turma, x.Value.Nome)})
    End Function

    ''' <summary>
    ''' The app argument is ignored, so both applications use the same name lookup.
    ''' </summary>
    Public Shared Function HashNomesDisciplinas(app As InovarMais.Core.Shared.AppItem, idsDisciplinas As List(Of Integer)) As Dictionary(Of Integer, String)
        Return InovarServices.EnsinoBasico.CurriculosServiceNovoLayout.HashNomesDisciplinas(idsDisciplinas)
    End Function

End Class
