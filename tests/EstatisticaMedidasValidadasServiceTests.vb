Imports Relatorios.Alunos
Imports DW

Public Class EstatisticaMedidasValidadasServiceTests
    Inherits Escola

    Private Shared Sub Ano(id As Integer, nivel As Integer, level As LevelEnum)
        ' Each year's short name is its id as text, and the integer level is cast straight to
        ' NivelEnsino, so the cycle a year falls into comes from that number, not from the id.
        EscolaStore.AnosEscolares.Add(New EscolaStore.AnoEscolar With {.Id = id, .NomeAbreviado = id.ToString, .Nivel = CType(nivel, InovarServices.NivelEnsino), .Level = level})
    End Sub

    Private Shared Sub Notas(idAluno As Integer, ParamArray v As Double())
        For Each x In v
            ' Grades are keyed by enrolment id idAluno * 10, all in Period2, one row per value;
            ' for example Notas(4, 14, 18) adds two grades under enrolment 40.
            EscolaStore.NotasFinais.Add(New EscolaStore.NotaFinal With {.IdMatricula = idAluno * 10, .Periodo = PeriodsEnum.Period2, .Valor = x})
        Next
    End Sub

    ''' <summary>7.º (7.A, 7.B) and 8.º (no class) in one cycle, 10.º in another, a vocational year;
    ''' student 4 attending, 5 transferred, 6 with measures not decided, 3 validated with no date,
    ''' 2 with categories 1+3 and 2 on two dates of one moment, 7 with category 3 in 1P and 1 in 3P.</summary>
    Public Sub New()
        Ano(7, 3, LevelEnum.Y7) : Ano(8, 3, LevelEnum.Y8) : Ano(10, 5, LevelEnum.Y10) : Ano(110, 6, LevelEnum.PY10)
        AddTurma(1, "A", 7) : AddTurma(2, "B", 7) : AddTurma(3, "A", 10) : AddTurma(4, "P", 110)
        AddAluno(1, "A", 1, 1) : AddAluno(2, "B", 2, 1) : AddAluno(3, "C", 3, 1) : AddAluno(4, "D", 3, 2, RegistrationSituationEnum.Assiduo)
        AddAluno(5, "E", 1, 2, RegistrationSituationEnum.Transferido) : AddAluno(6, "F", 1, 3) : AddAluno(7, "G", 1, 4) : AddAluno(8, "H", 4, 1)
        AddProcesso(1, True, #10/1/2024#, 1)
        AddProcesso(2, True, #2/1/2025#, 1, 3) : AddProcesso(2, True, #2/3/2025#, 2)
        AddProcesso(3, True, Nothing, 1)
        AddProcesso(6, False, #10/1/2024#, 3)
        AddProcesso(7, True, #10/1/2024#, 3) : AddProcesso(7, True, #5/1/2025#, 1)
        Notas(1, 2, 4) : Notas(2, 4) : Notas(5, 3) : Notas(6, 1, 5) : Notas(3, 9) : Notas(4, 14, 18) : Notas(8, 5)
    End Sub

    Private Shared Function Relatorio() As List(Of EB209j.Dados)
        ' Builds a fresh service on every call from the inherited school year and periods, so
        ' students or processes added after the constructor, as in the moment-window test, are
        ' included.
        Return New DL54_EstatisticaMedidasValidadasService(AnoLetivo, Periodos).GetDadosRelatorio()
    End Function

    Private Shared Function Item(r As List(Of EB209j.Dados), titulo As String) As EB209j.Dados
        ' Single throws when a title is missing or used twice; the chart title is used only when
        ' the entry has no table.
        Return r.Single(Function(d) If(d.Tabela Is Nothing, d.Grafico.Titulo, d.Tabela.Titulo) = titulo)
    End Function

    Private Shared Function Linhas(r As List(Of EB209j.Dados), titulo As String) As IEnumerable(Of String)
        ' Joins all four columns, so an empty fourth column leaves a trailing separator, as in
        ' "1P|2|5|".
        Return Item(r, titulo).Tabela.LinhasDaTabela.Select(Function(l) String.Join("|", l.ValorCol1, l.ValorCol2, l.ValorCol3, l.ValorCol4))
    End Function

    Private Shared Function Pontos(r As List(Of EB209j.Dados), titulo As String) As IEnumerable(Of String)
        ' Invariant formatting keeps "." as the decimal separator whatever the test culture is,
        ' matching expected values such as "42.9".
        Return Item(r, titulo).Grafico.Dados.Select(Function(p) FormattableString.Invariant($"{p.SerieName}|{p.FieldName}|{p.TotalField}"))
    End Function

    <Fact>
    Public Sub StudentsWithDecidedMeasuresAreCountedCumulativelyPerMomentAgainstTheWarehouse()
        Dim r = Relatorio()
        Assert.Equal({"1P|2|5|", "2P|3|4|", "3P|4|3|"}, Linhas(r, "Alunos com medidas por momento"))
        ' Seven students are counted at 2P: 3 with measures out of 7 gives 42.9, and 4 of 7 gives
        ' 57.1.
        Assert.Equal({"2P|Alunos com medidas|42.9", "2P|Alunos sem medidas|57.1"}, Pontos(r, "2P (%)"))
    End Sub

    <Fact>
    Public Sub StudentsAreDistributedByCycleYearClassAndHighestCategoryOfLatestMoment()
        Dim r = Relatorio()
        Assert.Equal({"Pré-escolar|0|0|0", "Ciclo Inicial|0|0|0", "Ciclo Elementar|2|3|3", "Progressão das Aprendizagens|0|0|0", "Ciclo Pleno|0|0|1"}, Linhas(r, "Alunos com medidas por ciclo"))
        Assert.Equal({"7.º|2|3|3", "8.º|0|0|0", "10.º|0|0|1"}, Linhas(r, "Alunos com medidas por ano"))
        Assert.Equal({"2P|7.º|100", "2P|8.º|0", "2P|10.º|0"}, Pontos(r, "Alunos com medidas por ano").Where(Function(p) p.StartsWith("2P")))
        ' Four students have measures at 3P, so 2 of 4 gives 50 and 1 of 4 gives 25.
        Assert.Equal({"7.A|7.º|50", "7.B|7.º|25", "10.A|10.º|25"}, Pontos(r, "Alunos com medidas por turma (%) - 3P"))
        ' Student 7's latest validation, at 3P, holds only category 1, so it counts as universal;
        ' 3 of 4 gives 75.
        Assert.Equal({"Medidas universais|Medidas universais|75", "Medidas seletivas|Medidas seletivas|0", "Medidas adicionais|Medidas adicionais|25"}, Pontos(r, "Alunos por tipo de medida (%) - 3P"))
    End Sub

    <Fact>
    Public Sub PassRatesAndGradeStatisticsCompareAllStudentsWithThoseWithMeasures()
        Dim r = Relatorio()
        ' Skip(2).Take(2) keeps the third and fourth points, the 2P pair of all students against
        ' those with measures.
        Assert.Equal({"% positivas (todos os alunos)|2P|62.5", "% positivas (alunos com medidas)|2P|66.7"}, Pontos(r, "Percentagem de positivas").Skip(2).Take(2))
        ' Crosses two levels with three statistics, so six charts; each contributes its point
        ' totals followed by its scale maximum.
        Dim v = From n In {"básico", "secundário"}, k In {"média", "mínima", "máxima"} Let g = Item(r, $"Ensino {n} - {k} - 2P").Grafico
                From x In g.Dados.Select(Function(p) p.TotalField).Concat({g.NumericalScaleMax}) Select x
        ' Three values per chart: all students, students with measures, then the scale maximum,
        ' which is 5 for básico and 20 for secundário.
        Assert.Equal({3.2, 3.33, 5, 1, 2, 5, 5, 4, 5, 11.5, 0, 20, 5, 0, 20, 18, 0, 20}, v)
    End Sub

    <Fact>
    Public Sub MomentWindowsCoverTheSchoolYearAndEarlierValidationsCountInEveryMoment()
        ' After 3P's end, in the holiday gap before 2P, and in the previous school year.
        Dim datas = {#7/10/2025#, #12/20/2024#, #6/1/2024#}
        For i = 0 To 2
            ' The last argument is the category: the previous-year validation gets category 2, and
            ' the others get category 1.
            AddAluno(11 + i, "X", 1, 5 + i) : AddProcesso(11 + i, True, datas(i), If(i = 2, 2, 1))
        Next
        Dim r = Relatorio()
        ' Against the base fixture, 1P gains only the previous-year student, 2P also gains the
        ' holiday-gap one, and 3P gains all three.
        Assert.Equal({"1P|3|7|", "2P|5|5|", "3P|7|3|"}, Linhas(r, "Alunos com medidas por momento"))
        Assert.Equal({33.3, 33.3, 33.3}, Item(r, "Alunos por tipo de medida (%) - 1P").Grafico.Dados.Select(Function(p) p.TotalField))
    End Sub

    <Fact>
    Public Sub MomentsOutsideTheClassicPeriodsGiveAReportWithoutMoments()
        Dim r = New DL54_EstatisticaMedidasValidadasService(AnoLetivo, {Momento(14, 4, #9/15/2024#, #6/20/2025#)}.ToList).GetDadosRelatorio()
        ' With a single non-classic moment, the first entry has no table, and the last chart below
        ' has no points.
        Assert.Null(r(0).Tabela)
        Assert.Empty(r.Last.Grafico.Dados)
    End Sub
End Class
