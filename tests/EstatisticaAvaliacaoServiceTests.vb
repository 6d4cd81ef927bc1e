Imports M = DL54.DL54_AvaliacaoMedidas
Imports S = DL54.DL54_EstatisticaAvaliacaoService

''' <summary>
''' Four students in two classes are rated with no processes added; each test builds the statistics
''' service with different filters and reads chart series or student lists.
''' </summary>
Public Class EstatisticaAvaliacaoServiceTests
    Inherits Escola

    ' Class 1 "B" (year 7): Rui, Ana; class 2 "A" (year 8): Eva, Rita. Subjects 5 MAT, 6 PORT.
    Public Sub New()
        AddTurma(1, "B", 7) : AddTurma(2, "A", 8)
        AddOferta(100, 1, 5, "MAT") : AddOferta(101, 1, 6, "PORT") : AddOferta(200, 2, 5, "MAT") : AddOferta(201, 2, 6, "PORT")
        AddAluno(1, "Rui", 1, 1) : AddAluno(2, "Ana", 1, 2) : AddAluno(3, "Eva", 2, 1) : AddAluno(4, "Rita", 2, 2)
        ' Moment 11 in MAT: Rui E, Ana PE, Eva NE and Rita E; moment 12 has only Rui's NE.
        Guardar(Avaliar(1, 1, 7, 5, 11, M.Eficazes), Avaliar(2, 1, 7, 5, 11, M.PoucoEficazes), Avaliar(3, 2, 8, 5, 11, M.NadaEficazes),
                Avaliar(4, 2, 8, 5, 11, M.Eficazes), Avaliar(1, 1, 7, 5, 12, M.NadaEficazes))
        ' Moment 11 in PORT: Rui na, Ana PE and Eva E; Rita has none.
        Guardar(Avaliar(1, 1, 7, 6, 11, M.NaoAplicavel), Avaliar(2, 1, 7, 6, 11, M.PoucoEficazes), Avaliar(3, 2, 8, 6, 11, M.Eficazes))
    End Sub

    Private Shared Sub Guardar(ParamArray avs As DL54_AvaliacaoAlunoDisciplinaMomento())
        Assert.True(DL54_AvaliacaoMedidasService.SaveAvaliacoesMedidas(AppItem.Regular, AnoLetivo, avs.ToList, "prof", "ip").IsValid)
    End Sub

    Private Shared Function Svc(Optional idTurma As Integer? = Nothing, Optional idAno As Integer? = Nothing) As S
        Return New S(AppItem.Regular, AnoLetivo, idTurma:=idTurma, idAno:=idAno)
    End Function

    Private Shared Function Valores(g As S.Dl54_DadosGrafico) As String()
        ' Invariant culture keeps "66.67" with a dot in every locale.
        Return g.ValueSeries.Select(Function(s) s.NomeSerie & ":" & String.Join("|", s.Valores.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture)))).ToArray
    End Function

    <Fact>
    Public Sub ConstructorsNarrowByProcessesStudentsClassAndYear()
        ' "1003" (Eva, class A) and "1001" (Rui, class B) are expected to count two students, so
        ' the duplicate counts once.
        Dim porProcessos = New S(AppItem.Regular, AnoLetivo, New List(Of String) From {"1003", "1003", "1001"}).GetDadosGraficoTurmas("11")
        ' Id 2 is Ana, so only class B and one student are expected.
        Dim porIds = New S(AppItem.Regular, AnoLetivo, New List(Of Integer) From {2}).GetDadosGraficoTurmas("11")
        Assert.Equal({"A", "B"}, porProcessos.LegendasSeries)
        Assert.Equal(2, porProcessos.AlunosConsiderados)
        Assert.Equal({"B"}, porIds.LegendasSeries)
        Assert.Equal(1, porIds.AlunosConsiderados)
        Assert.Equal({"A"}, Svc(idTurma:=2).GetDadosGraficoTurmas("11").LegendasSeries)
        Assert.Equal({"B"}, Svc(idAno:=7).GetDadosGraficoTurmas("11").LegendasSeries)
    End Sub

    <Fact>
    Public Sub ListsEachStudentOncePerRatingTypeWithSubjectNames()
        Dim porTipo = Svc().GetAlunosComAvaliacaoMedidasByTipo("11", {M.PoucoEficazes, M.Eficazes}.ToList)
        Dim txt = Function(t As M) porTipo(t).Select(Function(x) x.Item1 & " " & x.Item2 & ":" & String.Join(",", x.Item3))
        Assert.Equal({"1002 Ana:Disciplina MAT,Disciplina PORT"}, txt(M.PoucoEficazes))
        ' Ana is PE in both subjects and is expected once, with both subject names; students
        ' appear in process-number order.
        Assert.Equal({"1001 Rui:Disciplina MAT", "1003 Eva:Disciplina PORT", "1004 Rita:Disciplina MAT"}, txt(M.Eficazes))
        Assert.Empty(Svc().GetAlunosComAvaliacaoMedidas("99", M.Eficazes))
    End Sub

    <Fact>
    Public Sub ClassChartGivesRoundedPercentagesPerClassInNameOrder()
        Dim g = Svc().GetDadosGraficoTurmas("11")
        Assert.Equal({"A", "B"}, g.LegendasSeries)
        ' Series run na, E, PE, NE with one value per legend: A has three ratings (Eva NE, Rita E,
        ' Eva E), giving 66.67 E and 33.33 NE; B has four, giving 25 na, 25 E and 50 PE.
        Assert.Equal({"Não aplicável:0|25", "Eficazes:66.67|25", "Pouco eficazes:0|50", "Nada eficazes:33.33|0"}, Valores(g))
        Assert.Equal(4, g.AlunosConsiderados)
        ' A class of another year with the same name is a legend of its own.
        AddTurma(3, "A", 9) : AddOferta(300, 3, 5, "MAT") : AddAluno(5, "Luís", 3, 1)
        Guardar(Avaliar(5, 3, 9, 5, 11, M.Eficazes))
        ' Class 3 shares the name "A" but has year 9, so it gets its own legend, and legends stay
        ' in name order.
        Assert.Equal({"A", "A", "B"}, Svc().GetDadosGraficoTurmas("11").LegendasSeries)
    End Sub

    <Fact>
    Public Sub SubjectChartGivesOneLegendPerSubjectAndGroupAndFiltersByName()
        Dim g = Svc().GetDadosGrafico("11")
        Assert.Equal({"Disciplina MAT", "Disciplina PORT"}, g.LegendasSeries)
        ' MAT has four ratings (E, PE, NE, E), giving 50, 25 and 25; PORT has three (na, PE, E),
        ' giving 33.33 each.
        Assert.Equal({"Não aplicável:0|33.33", "Eficazes:50|33.33", "Pouco eficazes:25|33.33", "Nada eficazes:25|0"}, Valores(g))
        Dim f = Svc().GetDadosGrafico("11", {"Disciplina PORT"}.ToList)
        Assert.Equal({"Disciplina PORT"}, f.LegendasSeries)
        Assert.Equal({"Não aplicável:33.33", "Eficazes:33.33", "Pouco eficazes:33.33", "Nada eficazes:0"}, Valores(f))
        ' MAT in a second option group is a legend of its own.
        Dim outroGrupo = Avaliar(2, 1, 7, 5, 12, M.Eficazes)
        ' A different option group splits MAT into two legends at moment 12 (Rui's NE in group 0,
        ' Ana's E in group 1).
        outroGrupo.Disciplina.IdGrupo = 1
        Guardar(outroGrupo)
        Assert.Equal({"Disciplina MAT", "Disciplina MAT"}, Svc().GetDadosGrafico("12").LegendasSeries)
    End Sub

    <Fact>
    Public Sub SubjectYearChartMatchesNamesIgnoringCaseAndSkipsYearsWithoutRatings()
        Dim anos As New Dictionary(Of Integer, String) From {{8, "8.º"}, {9, "9.º"}, {7, "7.º"}}
        Dim g = Svc().GetDadosGraficoDisciplinaAnos("11", {"disciplina MAT"}.ToList, anos)
        ' Legends follow the dictionary order 8 then 7, keep the caller's spelling of the subject
        ' name, and skip year 9, which has no ratings.
        Assert.Equal({"disciplina MAT/8.º", "disciplina MAT/7.º"}, g.LegendasSeries)
        ' MAT year 8 has Eva NE and Rita E; year 7 has Rui E and Ana PE, so each pair splits
        ' 50/50.
        Assert.Equal({"Não aplicável:0|0", "Eficazes:50|50", "Pouco eficazes:0|50", "Nada eficazes:50|0"}, Valores(g))
    End Sub

    <Fact>
    Public Sub UnknownProcessesGiveNoDataYearWithoutRatingsDoesNotNarrowAndMomentsStaySeparate()
        Assert.False(New S(AppItem.Regular, AnoLetivo, New List(Of String) From {"9999"}).GetDadosGraficoTurmas("11").TemDados)
        ' Year 9 has no ratings, and the filter is expected to be dropped, so all four students
        ' count.
        Assert.Equal(4, Svc(idAno:=9).GetDadosGraficoTurmas("11").AlunosConsiderados)
        Dim g = Svc(idAno:=7).GetDadosGraficoTurmas("12")
        Assert.Equal({"B"}, g.LegendasSeries)
        ' Moment 12 holds only Rui's NE, so year 7 shows 100 in Nada eficazes.
        Assert.Equal({"Não aplicável:0", "Eficazes:0", "Pouco eficazes:0", "Nada eficazes:100"}, Valores(g))
    End Sub
End Class
