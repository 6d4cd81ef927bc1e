' Builds Excel reports of each student's rating of the effectiveness of measures, for every
' subject and assessment moment of a class. GetZip makes one workbook per class and zips them. The
' list overload of GetExcel puts every class as its own sheet in one workbook, and the
' single-class overload makes a one-sheet workbook. All three pass through FillSheet. FillSheet
' loads subjects and ratings, orders the students, then appends title, school year, headers, one
' row per student and a legend, in that order, to the shared workbook object.
Imports System.Linq
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Shared
Imports InovarServices
Imports InovarServices.API.Alunos
Imports InovarServices.API.Turmas
Imports InovarServices.DALDTOs
Imports ManageExcel
Imports NPOI.SS.UserModel

Public Class DL54_AvaliacaoExcelService


    ''' <summary>
    ''' Each entry's name is the class display name with invalid file-name characters and spaces
    ''' stripped, plus ".xlsx". Two classes whose names reduce to the same string make
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Shared Function GetZip(turmas As List(Of DTOTurmas), anoLetivo As Integer, momentos As List(Of OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Dim ficheiros = New Dictionary(Of String, Byte())
        Dim excel As Byte()

        For Each turma In turmas
            excel = GetExcel(turma.AppItem_, turma.PK_Turma, anoLetivo, turma.NomeTurmaComNomeAnoEscolar, momentos, numProcesso, comObservacoes)
            ficheiros.Add(turma.NomeTurmaComNomeAnoEscolar.ReplaceInvalidFileNameChars("").Replace(" ", "") + ".xlsx", excel)
        Next

        Return Zip.CompressBytes(ficheiros)
    End Function

    Public Shared Function GetExcel(turmas As List(Of DTOTurmas), anoLetivo As Integer, momentos As List(Of OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Dim pty = New PretyXLS2007()

        ' Each class adds a sheet to the same workbook, named from its display name with spaces
        ' removed.
        For Each turma As DTOTurmas In turmas
            FillSheet(pty, turma.AppItem_, turma.PK_Turma, anoLetivo, turma.NomeTurmaComNomeAnoEscolar.Replace(" ", ""), momentos, numProcesso, comObservacoes)
        Next

        Return pty.AsByteArray()
    End Function

    Public Shared Function GetExcel(app As AppItem, idTurma As Integer, anoLetivo As Integer, nomeTurma As String, momentos As List(Of OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As Byte()
        Dim pty = New PretyXLS2007()

        FillSheet(pty, app, idTurma, anoLetivo, nomeTurma, momentos, numProcesso, comObservacoes)

        Return pty.AsByteArray()
    End Function

    ''' <summary>
    ''' Appends one sheet to wk and returns that same object. Rows are written strictly top to
    ''' bottom, so the order of the AddRow calls below is the sheet layout.
    ''' </summary>
    Private Shared Function FillSheet(wk As PretyXLS2007, app As AppItem, idTurma As Integer, anoLetivo As Integer, nomeTurma As String, momentos As List(Of OrganizacaoPeriodo), numProcesso As Boolean, comObservacoes As Boolean) As PretyXLS2007

        Dim disciplinas As List(Of DL54_DisciplinaComNome) = DL54_Service_PorAplicacao.GetDisciplinasTurma(app, idTurma)
        Dim isAHH As Boolean = app = AppItem.AHH
        Dim mostrarMedidas As Boolean = False

        Dim alunos As IEnumerable(Of DL54_AvaliacaoAluno) = DL54_AvaliacaoMedidasService.GetAvaliacoesPorTurma(app, idTurma, anoLetivo)
        ' Student order is delegated to AlunosService, keyed on name, order number and process
        ' number. The data rows follow the order it leaves.
        AlunosService.SetStudentsSorted(alunos, Function(x) x.Aluno.Nome, Function(x) x.Aluno.NumeroOrdem, Function(x) x.Aluno.Processo, app, AppNivel.ProfessorTurma)

        wk.CreatSingleShet(nomeTurma)

        ' Observations appear only when exactly one moment is selected. Then each subject spans
        ' two columns (rating, observation); otherwise it spans one column per moment. With 3
        ' subjects: 2 moments give 2 + 3*2 = 8 columns, 1 moment with observations also gives 8,
        ' and 1 moment without gives 5.
        Dim mostrarObs = comObservacoes AndAlso momentos.Count = 1
        Dim colspanAvlThisMoment = If(mostrarObs, 2, momentos.Count)
        Dim rowHeader As List(Of PretyXLS2007.Cell) = New List(Of PretyXLS2007.Cell)
        rowHeader.Add(GetCell_Header("N.º", 1))
        rowHeader.Add(GetCell_Header("Nome", 1))

        Dim iDisc As Integer = rowHeader.Count
        Dim totalColumns As Integer = iDisc + (disciplinas.Count * colspanAvlThisMoment)

        wk.AddRowSemFormatacao({GetCell_LeftAligned("DL54: AVALIAÇÃO DA EFICÁCIA DAS MEDIDAS", totalColumns)})

        ' The label is the year followed by the last two digits of the next year. Substring(2, 2)
        ' assumes a four-digit year.
        Dim sSubTitle As String = String.Format("{0}/{1}", anoLetivo, (anoLetivo + 1).ToString.Substring(2, 2))

        If momentos.Count = 1 Then
            sSubTitle = sSubTitle + " - " + momentos.FirstOrDefault.Designacao
        End If

        AddEmptyRow(wk)

        wk.AddRowSemFormatacao({GetCell_LeftAligned(sSubTitle, totalColumns)})

        AddEmptyRow(wk)

        Dim rowSubHeader As List(Of PretyXLS2007.Cell) = New List(Of PretyXLS2007.Cell)

        For Each Discip As DL54_DisciplinaComNome In disciplinas
            rowHeader.Add(GetCell_Header(Discip.Sigla, colspanAvlThisMoment))

            If mostrarObs Then
                rowSubHeader.Add(GetCell_SubHeader("Av"))
                rowSubHeader.Add(GetCell_SubHeader("Obs"))
            End If

            ' A per-moment sub-header is written only for several moments. A single moment without
            ' observations leaves rowSubHeader empty, so no sub-header row is added.
            If momentos.Count > 1 Then
                For Each momento In momentos
                    rowSubHeader.Add(GetCell_SubHeader(momento.DesignacaoCurta))
                Next
            End If
        Next

        wk.AddRow(rowHeader.ToArray(), 12)
        If rowSubHeader.Any() Then
            ' The offset iDisc starts the sub-header under the first subject column, skipping the
            ' number and name columns.
            wk.AddRow(rowSubHeader.ToArray(), 12, iDisc)
        End If

        For Each aluno In alunos
            Dim row As New List(Of PretyXLS2007.Cell)
            ' numProcesso switches the first column from the order number to the process number.
            row.Add(GetCell_LeftAligned(If(Not numProcesso, aluno.Aluno.NumeroOrdem.ToString(), aluno.Aluno.Processo.ToString())))
            row.Add(GetCell_LeftAligned(aluno.Aluno.Nome))

            For Each Discip As DL54_DisciplinaComNome In disciplinas

                ' The subject match uses IsEqual, which takes isAHH, so how subjects compare
                ' depends on the application.
                Dim avsAlunoNestaDisciplina As List(Of DL54_AvaliacaoDisciplina) = aluno.Avaliacoes.FindAll(Function(x) x.Disciplina.IsEqual(Discip.Disciplina, isAHH))

                For Each momento As OrganizacaoPeriodo In momentos
                    ' A moment is matched by comparing MomentoAvaliacao with the moment Id as
                    ' text. A missing rating, or one without EficaciaMedidas, still writes empty
                    ' cells. This keeps every row aligned with the header columns.
                    Dim av As DL54_AvaliacaoDisciplina = avsAlunoNestaDisciplina.Find(Function(x) x.Avaliacao.MomentoAvaliacao = momento.Id.ToString())
                    Dim avaliacao = ""
                    Dim obs = ""
                    If av IsNot Nothing AndAlso av.Avaliacao IsNot Nothing AndAlso av.Avaliacao.EficaciaMedidas IsNot Nothing Then
                        avaliacao = av.Avaliacao.EficaciaMedidas.Sigla
                        obs = av.Avaliacao.Obs
                    End If
                    row.Add(GetCell(avaliacao))
                    ' The observation cell is added only alongside the "Obs" sub-header column,
                    ' keeping the two-cells-per-subject layout.
                    If mostrarObs Then row.Add(GetCell_LeftAligned(obs))
                Next
            Next

            wk.AddRow(row.ToArray())
        Next

        AddEmptyRow(wk)
        ' The legend spans the full table width, in a row of height 10 like the spacer rows.
        wk.AddRowSemFormatacao({GetCell_LeftAligned(DL54_AvaliacaoMedidas.GetAllAsLegenda(), totalColumns)}, 10)

        Return wk
    End Function

    ''' <summary>
    ''' A spacer row of a single empty, unformatted cell, height 10.
    ''' </summary>
    Private Shared Sub AddEmptyRow(wk As PretyXLS2007)
        wk.AddRowSemFormatacao({GetCell("")}, 10)
    End Sub

    Private Shared Function GetCell_Header(valor As String, colSpan As Integer) As PretyXLS2007.Cell
        Return GetCell(valor, IndexedColors.Grey25Percent.Index, colSpan, HorizontalAlignment.CENTER, False)
    End Function
    Private Shared Function GetCell_SubHeader(valor As String) As PretyXLS2007.Cell
        Return GetCell(valor, IndexedColors.Automatic.Index, 1, HorizontalAlignment.CENTER, False)
    End Function
    Private Shared Function GetCell(valor As String) As PretyXLS2007.Cell
        Return GetCell(valor, IndexedColors.Automatic.Index)
    End Function
    Private Shared Function GetCell_LeftAligned(valor As String, colSpan As Integer) As PretyXLS2007.Cell
        Return GetCell(valor, IndexedColors.Automatic.Index, colSpan, HorizontalAlignment.LEFT)
    End Function
    Private Shared Function GetCell_LeftAligned(valor As String) As PretyXLS2007.Cell
        Return GetCell(valor, IndexedColors.Automatic.Index, 1, HorizontalAlignment.LEFT)
    End Function
    Private Shared Function GetCell(valor As String, colorIndex As Short) As PretyXLS2007.Cell
        Return GetCell(valor, colorIndex, 1, HorizontalAlignment.CENTER)
    End Function
    Private Shared Function GetCell(valor As String, colorIndex As Short, colSpan As Integer) As PretyXLS2007.Cell
        Return GetCell(valor, colorIndex, colSpan, HorizontalAlignment.CENTER)
    End Function
    ''' <summary>
    ''' Every helper above funnels here. Borders are on by default; the header and sub-header
    ''' helpers pass False to turn them off.
    ''' </summary>
    Private Shared Function GetCell(valor As String, colorIndex As Short, colSpan As Integer, alignment As NPOI.SS.UserModel.HorizontalAlignment, Optional showBorders As Boolean = True) As PretyXLS2007.Cell
        Dim newCell = New PretyXLS2007.Cell(valor, colSpan, colorIndex, alignment)
        newCell.ShowBorders = showBorders
        Return newCell
    End Function
End Class
