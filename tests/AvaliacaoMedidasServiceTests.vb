Imports S = DL54.DL54_AvaliacaoMedidasService, M = DL54.DL54_AvaliacaoMedidas

''' <summary>
''' Each test builds its own classes, students and processes on the fresh store and database from
''' Escola, then calls the ratings service.
''' </summary>
Public Class AvaliacaoMedidasServiceTests
    Inherits Escola

    <Fact>
    Public Sub SavedRatingsAreListedPerSubject()
        AddTurma(1, "A", 7)
        AddOferta(100, 1, 5, "MAT")
        AddAluno(1, "Rui", 1, 2)
        AddAluno(2, "Ana", 1, 1)
        AddProcesso(1, True, #10/1/2024#, 1)
        AddProcesso(2, True, #10/1/2024#, 2)

        Dim saved = DL54_AvaliacaoMedidasService.SaveAvaliacoesMedidas(AppItem.Regular, AnoLetivo, New List(Of DL54_AvaliacaoAlunoDisciplinaMomento) From {
            Avaliar(1, 1, 7, 5, 11, DL54_AvaliacaoMedidas.Eficazes, "bem"),
            Avaliar(2, 1, 7, 5, 11, DL54_AvaliacaoMedidas.NadaEficazes)}, "prof", "127.0.0.1")

        ' Rui has order number 2 and Ana has 1, so the list is expected in order-number order and
        ' not in insertion order.
        Dim lista = DL54_AvaliacaoMedidasService.GetAvaliacoesPorDisciplina(AppItem.Regular, AnoLetivo, 1, 5, {100}.ToList, 0, 1, 7, Periodos, Periodos(0), False)

        Assert.True(saved.IsValid)
        Assert.Equal({"Ana", "Rui"}, lista.Select(Function(x) x.Aluno.Nome))
        Assert.Equal(DL54_AvaliacaoMedidas.NadaEficazes, lista(0).Avaliacoes(0).EficaciaMedidas)
        Assert.Equal(DL54_AvaliacaoMedidas.Eficazes, lista(1).Avaliacoes(0).EficaciaMedidas)
        Assert.Equal("bem", lista(1).Avaliacoes(0).Obs)
        ' Only moment 11 was saved, yet one entry per period in the given list is expected.
        Assert.Equal(3, lista(1).Avaliacoes.Count)
    End Sub

    Private Const R = AppItem.Regular, H = AppItem.AHH

    Private Shared Function Save(app As AppItem, ParamArray itens As DL54_AvaliacaoAlunoDisciplinaMomento()) As InovarServices.ValidationResult
        Return S.SaveAvaliacoesMedidas(app, AnoLetivo, itens.ToList, "p", "ip")
    End Function

    ''' <summary>
    ''' Enrolment 10 is student 1's enrolment, because AddAluno makes enrolment ids student id × 10.
    ''' </summary>
    Private Shared Sub Propor(momento As OrganizacaoPeriodo, nota As String)
        EscolaStore.Propostas.Add(New EscolaStore.Proposta With {.IdMatricula = 10, .IdDisciplina = 5, .Momento = momento, .Nota = nota})
    End Sub

    Private Shared Function Av(momento As String, r As M, Optional obs As String = Nothing) As DL54_AvaliacaoMedidasMomento
        Return New DL54_AvaliacaoMedidasMomento With {.MomentoAvaliacao = momento, .EficaciaMedidas = r, .Obs = obs}
    End Function

    Private Shared Function Txt(x As DL54_AvaliacaoMedidasMomento) As String
        ' A missing rating adds nothing before the slash, so an unrated moment 12 reads "12/" and
        ' a rated one "13E/".
        Return x.MomentoAvaliacao & x.EficaciaMedidas?.Sigla & "/" & x.Obs
    End Function

    Private Shared Function Txt(x As DL54_AvaliacaoDisciplina) As String
        Return x.Disciplina.Id & ":" & Txt(x.Avaliacao)
    End Function

    <Theory>
    <InlineData("9", "10", 1)>
    <InlineData("12", "10", 3)>
    <InlineData("s", "B", 1)>
    <InlineData("b", "B", 2)>
    <InlineData("10", "B", 4)>
    <InlineData("", "10", 4)>
    Public Sub CalcularComparesNumbersOrGradesElseKeepsRating(ant As String, atu As String, id As Integer)
        Dim x = Av("1", M.NaoAplicavel)
        x.Calcular(ant, atu)
        Assert.Equal(id, x.EficaciaMedidas.Id)
        Assert.Equal(id <> 4, x.IsCalculada)
    End Sub

    <Fact>
    Public Sub RatingScaleAndNoteWithoutRating()
        ' Ids 0 to 4 map to themselves and an unknown id (9) falls back to 0.
        Assert.Equal({0, 1, 2, 3, 4, 0}, {0, 1, 2, 3, 4, 9}.Select(Function(i) M.FromID(i).Id))
        Assert.Equal("NE - Nada eficazes; PE - Pouco eficazes; E - Eficazes; na - Não aplicável", M.GetAllAsLegenda)
        Assert.Equal({False, True, True, True, False}, {0, 1, 2, 3, 4}.Select(Function(i) M.IsAvaliacao(i)))
        ' A note counts as having no rating only when the rating is not applicable or missing, and
        ' a whitespace note does not count.
        Assert.Equal({True, True, False, False}, {Av("", M.NaoAplicavel, "x"), Av("", Nothing, "x"), Av("", M.Eficazes, "x"),
            Av("", Nothing, " ")}.Select(Function(x) x.TemObsSemAvaliacao))
        ' An item with no rating object at all is expected to give False.
        Assert.False(New DL54_AvaliacaoAlunoDisciplinaMomento().TemObsSemAvaliacao)
    End Sub

    <Fact>
    Public Sub ToAvalMomentoKeepsSavedRatingElseWorksItOut()
        Dim ad As New DL54_AvaliacaoAlunoDisciplina With {.PropostaAnterior = "9", .PropostaAtual = "10", .Avaliacoes = {Av("1", M.NaoAplicavel, "x"), Av("2", M.NadaEficazes),
            Av("3", M.NaoAvaliado, "y")}.ToList}
        Dim v = {1, 2, 3, 4}.Select(Function(i) ad.ToAvalMomento(i).Avaliacao).ToList
        ' Saved real ratings (na, NE) are kept; the not-rated moment 3 and the absent moment 4 are
        ' worked out from the 9→10 proposals as E, and moment 3 keeps its note "y".
        Assert.Equal({"1na/x", "2NE/", "3E/y", "4E/"}, v.Select(AddressOf Txt))
        Assert.Equal({False, False, True, True}, v.Select(Function(x) x.IsCalculada))
    End Sub

    <Fact>
    Public Sub ClassHasDL54OnlyWithAStudentWhoseMeasuresAreAllDecided()
        AddTurma(1, "A", 7) : AddTurma(2, "B", 7)
        AddAluno(1, "Rui", 1, 1) : AddAluno(2, "Ana", 2, 1) : AddAluno(3, "Eva", 2, 2)
        ' Rui (class 1) has two decided measures; Ana's are undecided and Eva has no process, so
        ' class 2 is expected to have none.
        AddProcesso(1, True, Nothing, 1, 2) : AddProcesso(2, False, Nothing, 1, 2)
        Dim f = Function(ano As Integer, t As Integer) S.VerificaTurmaTemDL54(ano, R, t)
        Assert.Equal({True, False, False}, {f(AnoLetivo, 1), f(AnoLetivo, 2), f(AnoLetivo - 1, 1)})
    End Sub

    <Fact>
    Public Sub ListsDecidedStudentsOfCurrentEnrolmentWithPeriodProposals()
        AddTurma(1, "A", 7) : AddOferta(100, 1, 5, "MAT")
        AddAluno(1, "Rui", 1, 2) : AddAluno(2, "Ana", 1, 1)
        AddProcesso(1, True, Nothing, 1) : AddProcesso(2, False, Nothing, 1)
        Propor(Periodos(0), "3") : Propor(Periodos(1), "4") : Propor(Periodos(2), "5")
        ' Saved under enrolment 7 instead of Rui's current 10, so moment 12 is expected to show no
        ' rating.
        Dim antiga = Avaliar(1, 1, 7, 5, 12, M.NadaEficazes, "velha")
        antiga.Aluno.IdMatricula = 7
        Save(R, antiga, Avaliar(1, 1, 7, 5, 13, M.Eficazes))
        ' The moment list is reversed and period 2 is current; ratings follow the given order 13,
        ' 12, 11, and the proposals are taken from periods 1 and 2.
        Dim l = S.GetAvaliacoesPorDisciplina(R, AnoLetivo, 1, 5, {100}.ToList, 0, 1, 7, Periodos.AsEnumerable.Reverse.ToList, Periodos(1), False)
        Assert.Equal({"Rui"}, l.Select(Function(x) x.Aluno.Nome))
        Assert.Equal({"3", "4"}, {l(0).PropostaAnterior, l(0).PropostaAtual})
        Assert.Equal({"13E/", "12/", "11/"}, l(0).Avaliacoes.Select(AddressOf Txt))
    End Sub

    <Fact>
    Public Sub SemestersTakePreviousProposalFromLatestNonInterimMomentBefore()
        ' Four moments, ids 20 to 23, start 0, 60, 90 and 150 days after 1 September and last 20
        ' days each; the third is marked interim.
        Dim ms = {0, 60, 90, 150}.Select(Function(n, i) Momento(20 + i, 1, #9/1/2024#.AddDays(n), #9/1/2024#.AddDays(n + 20))).ToList
        ms(2).Intercalar = True
        AddTurma(1, "A", 10) : AddOferta(100, 1, 5, "MAT") : AddAluno(1, "Rui", 1, 1) : AddProcesso(1, True, Nothing, 1)
        For i = 0 To 3 : Propor(ms(i), {"S", "B", "I", "MB"}(i)) : Next
        Dim l = S.GetAvaliacoesPorDisciplina(R, AnoLetivo, 1, 5, {100}.ToList, 0, 1, 7, ms, ms(3), True)
        ' The current moment gives "MB"; the previous proposal skips the interim "I" and takes
        ' "B".
        Assert.Equal({"B", "MB"}, {l(0).PropostaAnterior, l(0).PropostaAtual})
    End Sub

    <Fact>
    Public Sub VocationalStudentsAreListedAsEnrolledWithTheirRatings()
        AddTurma(2, "P", 10, H) : AddOferta(200, 2, 8, "TIC")
        ' Enrolment situation 3 is still expected to report IsMatriculado.
        AddAluno(3, "Eva", 2, 1, 3) : AddProcesso(3, True, Nothing, 1)
        Save(H, Avaliar(3, 2, 10, 8, 12, M.PoucoEficazes))
        Dim l = S.GetAvaliacoesPorDisciplina(H, AnoLetivo, 2, 8, {200}.ToList, 0, 1, 7, Periodos, Periodos(1), False)
        Assert.Equal({"Eva"}, l.Select(Function(x) x.Aluno.Nome))
        Assert.True(l(0).IsMatriculado)
        ' The rating was saved through Avaliar, which always builds a Regular class, yet it is
        ' read back under the AHH application.
        Assert.Equal({"11/", "12PE/", "13/"}, l(0).Avaliacoes.Select(AddressOf Txt))
    End Sub

    <Fact>
    Public Sub SaveSkipsUnratedItemsAndEmptiesNoteOfNotApplicable()
        Dim x = Avaliar(2, 1, 7, 5, 11, Nothing, "z")
        Assert.True(Save(R, x, Avaliar(1, 1, 7, 5, 11, M.NaoAplicavel, "x")).IsValid)
        ' Ana's item has no rating and is skipped; the not-applicable rating is stored with value
        ' 4.
        Assert.Equal({"1:4"}, EscolaStore.Avaliacoes.Select(Function(a) a.Aluno & ":" & a.NotaValor))
        ' The note "x" of the not-applicable rating is stored empty.
        Assert.Equal({"1:"}, EscolaStore.AvaliacoesDescritivas.Select(Function(a) a.Aluno & ":" & a.Descricao))
        Assert.True(Save(R).IsValid)
        x.Disciplina = Nothing
        ' Without a subject the save is expected to fail as a whole and return the generic
        ' message.
        Dim v = Save(R, x)
        Assert.Equal({"False", "Não foi possível gravar as avaliações"}, {v.IsValid.ToString, v.Message})
    End Sub

    <Fact>
    Public Sub SubjectsToRateLeaveOutTechnologicalOnlyForVocationalWhenAsked()
        AddTurma(1, "A", 7) : AddOferta(100, 1, 5, "MAT") : AddOferta(102, 1, 6, "TEC", 0, True)
        AddTurma(2, "P", 10, H) : AddOferta(200, 2, 8, "POR") : AddOferta(201, 2, 9, "TIC", 0, True)
        Dim f = Function(app As AppItem, t As Integer, ex As Boolean) String.Join(",", S.GetDisciplinasParaAvaliar(app, t, ex).Select(Function(o) o.Sigla))
        ' Technological subjects are left out only for the vocational application and only when
        ' asked; the regular class keeps TEC.
        Assert.Equal({"MAT,TEC", "POR,TIC", "POR"}, {f(R, 1, True), f(H, 2, False), f(H, 2, True)})
    End Sub

    <Fact>
    Public Sub TeacherOfferingsAndSubjectCheckFollowTheApplication()
        AddOferta(100, 1, 5, "MAT", 9) : AddOferta(101, 1, 6, "POR", 9) : AddOferta(102, 1, 5, "MAT", 8) : AddOferta(200, 2, 8, "TIC", 9)
        ' For the regular application only the teacher's offerings in the given class and subject
        ' count, so only 100 is expected; for AHH every offering of teacher 9 counts.
        Assert.Equal({100}, S.GetIdsOfertaTurnoProfessor(R, 9, 1, 5, 7))
        Assert.Equal({100, 101, 200}, S.GetIdsOfertaTurnoProfessor(H, 9, 1, 5, 7))
        ' Regular checks go by class and subject and ignore the offering id (8/1/5 matches
        ' offering 102 and 8/1/6 does not); AHH checks go by the offering's teacher only.
        Assert.Equal({True, False, True, False}, {S.IsProfessorDisciplina(R, 8, 1, 5, 0), S.IsProfessorDisciplina(R, 8, 1, 6, 102),
            S.IsProfessorDisciplina(H, 9, 0, 0, 200), S.IsProfessorDisciplina(H, 8, 2, 8, 200)})
    End Sub

    ''' <summary>
    ''' Shared fixture: Rui (decided) has MAT E with note "bem" at 11, NE at 12 and POR PE with note
    ''' "ok" at 11; Ana (undecided) has MAT E at 11.
    ''' </summary>
    Private Shared Sub Turma()
        AddTurma(1, "A", 7) : AddOferta(100, 1, 5, "MAT") : AddOferta(101, 1, 6, "POR")
        AddAluno(1, "Rui", 1, 2) : AddAluno(2, "Ana", 1, 1) : AddProcesso(1, True, Nothing, 1) : AddProcesso(2, False, Nothing, 1)
        Save(R, Avaliar(1, 1, 7, 5, 11, M.Eficazes, "bem"), Avaliar(1, 1, 7, 5, 12, M.NadaEficazes), Avaliar(2, 1, 7, 5, 11, M.Eficazes))
        Save(R, Avaliar(1, 1, 7, 6, 11, M.PoucoEficazes, "ok"))
    End Sub

    <Fact>
    Public Sub RatingsBecomeOneTablePerSubjectWithAColumnPerMoment()
        Turma()
        Dim t = Function(n As Boolean) S.GetAsDataTables(R, AnoLetivo, 1, S.GetDisciplinasParaAvaliar(R, 1, False), Periodos, Periodos(0), False, n)
        Dim a = t(True)
        Assert.Equal({"N.º", "Nome", "Sit.", "Data Situação", "1.º Período", "2.º Período", "3.º Período"}, a(0).Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName))
        Assert.Equal({"Disciplina MAT", "Disciplina POR"}, a.Select(Function(x) x.TableName))
        ' With the last flag set the first column is the process number, and ratings appear by
        ' full name per period column, empty where none was saved.
        Assert.Equal({"1001", "Rui", "Matriculado", "15/09/2024", "Eficazes", "Nada eficazes", ""}, a(0).Rows(0).ItemArray.Select(Function(x) x.ToString))
        ' With the flag off the first cell is Rui's order number 2; Ana is undecided, so POR has
        ' only Rui's row.
        Assert.Equal({"2", "1"}, {t(False)(0).Rows(0)(0), a(1).Rows.Count.ToString})
    End Sub

    <Fact>
    Public Sub ClassRatingsListDecidedStudentsWithNotesPerSubjectAndMoment()
        Turma()
        Dim v = S.GetAvaliacoesPorTurma(R, 1, AnoLetivo)
        ' Only Rui is listed, because Ana's measures are undecided even though she has a saved
        ' rating.
        Assert.Equal({"Rui"}, v.Select(Function(x) x.Aluno.Nome))
        Assert.Equal({"5:11E/bem", "5:12NE/", "6:11PE/ok"}, v(0).Avaliacoes.Select(AddressOf Txt))
    End Sub

    <Fact>
    Public Sub StudentRatingsOfOneMomentAcrossSubjects()
        Turma()
        Assert.Equal({"5:11E/bem", "6:11PE/ok"}, S.GetAvaliacoesPorAluno(R, 1, 1, 11).Select(AddressOf Txt))
    End Sub
End Class
