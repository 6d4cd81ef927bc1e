Imports System.IO
Imports System.IO.Compression
Imports InovarServices.DALDTOs
Imports NPOI.XSSF.UserModel
Imports Svc = DL54.DL54_AvaliacaoExcelService

''' <summary>
''' Fixture of classes 7/A and 8/C, each offering MAT (subject 5) and PT (subject 6), with five
''' students and saved ratings; the tests read back the bytes the Excel service returns.
''' </summary>
Public Class AvaliacaoExcelServiceTests
    Inherits Escola

    ''' <summary>
    ''' The tests expect these display names to become sheet names "7.ºA B" and "8.ºC" and zip
    ''' entries "7.ºAB.xlsx" and "8.ºC.xlsx".
    ''' </summary>
    Private ReadOnly Turmas As New List(Of DTOTurmas) From {
        New DTOTurmas With {.AppItem_ = AppItem.Regular, .PK_Turma = 1, .NomeTurmaComNomeAnoEscolar = "7.º A/B"},
        New DTOTurmas With {.AppItem_ = AppItem.Regular, .PK_Turma = 2, .NomeTurmaComNomeAnoEscolar = "8.º C"}}

    Public Sub New()
        AddTurma(1, "A", 7) : AddTurma(2, "C", 8)
        For t = 1 To 2
            ' Offering ids are t*10+1 for MAT and t*10+2 for PT, so class 1 gets 11 and 12 and
            ' class 2 gets 21 and 22.
            AddOferta(t * 10 + 1, t, 5, "MAT") : AddOferta(t * 10 + 2, t, 6, "PT")
        Next
        For Each a In {"1Rui12", "2Ana11", "3Eva21", "4Rita22", "5Ze13"}
            ' Each code packs student id, name, class and order number: "1Rui12" gives id 1, name
            ' "Rui" (the characters between the first one and the last two), class 1 and number 2.
            AddAluno(Val(a(0)), a.Substring(1, a.Length - 3), Val(a(a.Length - 2)), Val(a(a.Length - 1)))
            ' Students 1 to 4 get decided measures but Ze (id 5) does not, which keeps him off the
            ' 7A sheet although he is enrolled in class 1.
            AddProcesso(Val(a(0)), Val(a(0)) < 5, Nothing, 1)
        Next
        Guardar(Avaliar(2, 1, 7, 5, 11, DL54_AvaliacaoMedidas.Eficazes, "bem"), Avaliar(1, 1, 7, 5, 11, DL54_AvaliacaoMedidas.NadaEficazes),
                Avaliar(2, 1, 7, 5, 12, DL54_AvaliacaoMedidas.PoucoEficazes))
        ' The note "x" given with a not-applicable rating is expected to come out empty ("na|" in
        ' the first test).
        Guardar(Avaliar(2, 1, 7, 6, 11, DL54_AvaliacaoMedidas.NaoAplicavel, "x"))
        Guardar(Avaliar(3, 2, 8, 5, 11, DL54_AvaliacaoMedidas.Eficazes))
    End Sub

    Private Shared Sub Guardar(ParamArray avs As DL54_AvaliacaoAlunoDisciplinaMomento())
        Assert.True(DL54_AvaliacaoMedidasService.SaveAvaliacoesMedidas(AppItem.Regular, AnoLetivo, avs.ToList, "prof", "ip").IsValid)
    End Sub

    Private Shared Function Livro(b As Byte()) As XSSFWorkbook
        Return New XSSFWorkbook(New MemoryStream(b))
    End Function

    Private Shared Function Linhas(s As NPOI.SS.UserModel.ISheet) As IEnumerable(Of String)
        ' Joins each row's cells with "|" up to the row's LastCellNum and reads absent cells as
        ' empty, so every written cell must hold text for StringCellValue.
        Return Enumerable.Range(0, s.LastRowNum + 1).Select(Function(r) String.Join("|", Enumerable.Range(0, s.GetRow(r).LastCellNum).Select(Function(c) If(s.GetRow(r).GetCell(c)?.StringCellValue, ""))))
    End Function

    <Fact>
    Public Sub OneClassOnePeriodShowsRatingsWithNotes()
        Dim s = Livro(Svc.GetExcel(AppItem.Regular, 1, AnoLetivo, "7A", {Periodos(0)}.ToList, False, True)).GetSheetAt(0)
        Assert.Equal("7A", s.SheetName)
        ' Ana (number 1) comes before Rui (number 2), and each subject spans an Av and an Obs
        ' column, which gives six columns in all.
        Assert.Equal({"DL54: AVALIAÇÃO DA EFICÁCIA DAS MEDIDAS|||||", "", "2024/25 - 1.º Período|||||", "", "N.º|Nome|MAT||PT|", "||Av|Obs|Av|Obs",
                      "1|Ana|E|bem|na|", "2|Rui|NE|||", "", DL54_AvaliacaoMedidas.GetAllAsLegenda() & "|||||"}, Linhas(s))
        ' The title, the period line and the legend are merged across all six columns, and each
        ' subject header is merged over its own two.
        Assert.Equal({"A1:F1", "A3:F3", "C5:D5", "E5:F5", "A10:F10"}, s.MergedRegions.Select(Function(m) m.FormatAsString()))
    End Sub

    <Fact>
    Public Sub SeveralPeriodsGetOneColumnEachWithoutNotesAndProcessNumbers()
        Dim s = Livro(Svc.GetExcel(AppItem.Regular, 1, AnoLetivo, "7A", Periodos, True, True)).GetSheetAt(0)
        ' With all periods the period line shows only the school year, each subject gets a
        ' 1P/2P/3P column, and the first column holds process numbers (1000 + student id).
        Assert.Equal({"2024/25|||||||", "", "N.º|Nome|MAT|||PT||", "||1P|2P|3P|1P|2P|3P", "1002|Ana|E|PE||na||", "1001|Rui|NE|||||"}, Linhas(s).Skip(2).Take(6))
    End Sub

    <Fact>
    Public Sub SeveralClassesGetOneSheetEach()
        Dim w = Livro(Svc.GetExcel(Turmas, AnoLetivo, {Periodos(0)}.ToList, False, False))
        Assert.Equal({"7.ºA B", "8.ºC"}, {0, 1}.Select(Function(i) w.GetSheetName(i)))
        ' Without notes there is no sub-header row, so students start right after the subject
        ' header; Rita has no rating.
        Assert.Equal({"N.º|Nome|MAT|PT", "1|Eva|E|", "2|Rita||"}, Linhas(w.GetSheetAt(1)).Skip(4).Take(3))
    End Sub

    <Fact>
    Public Sub ZipHoldsOneWorkbookPerClass()
        Dim z = New ZipArchive(New MemoryStream(Svc.GetZip(Turmas, AnoLetivo, {Periodos(0)}.ToList, False, False)))
        Assert.Equal({"7.ºAB.xlsx", "8.ºC.xlsx"}, z.Entries.Select(Function(e) e.Name))
        Dim ms = New MemoryStream() : z.Entries(1).Open().CopyTo(ms)
        ' Row 5 is the first student row, because without notes there is no sub-header.
        Assert.Equal("1|Eva|E|", Linhas(Livro(ms.ToArray()).GetSheetAt(0))(5))
    End Sub
End Class
