' Stand-in for the larger system's ManageExcel library: PretyXLS2007 writes a real xlsx through
' NPOI's XSSFWorkbook (sheets, rows, merged column spans, fill colour, alignment, borders, font size).
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace ManageExcel

    Public Class PretyXLS2007

        Public Class Cell
            Public Property Valor As String
            Public Property ColSpan As Integer
            Public Property ColorIndex As Short
            Public Property Alignment As HorizontalAlignment
            Public Property ShowBorders As Boolean

            Public Sub New(valor As String, colSpan As Integer, colorIndex As Short, alignment As HorizontalAlignment)
                Me.Valor = valor
                Me.ColSpan = colSpan
                Me.ColorIndex = colorIndex
                Me.Alignment = alignment
            End Sub
        End Class

        ''' <summary>Colour index that leaves a cell without fill.</summary>
        Private Shared ReadOnly SemCor As Short = IndexedColors.Automatic.Index

        Private ReadOnly _workbook As New XSSFWorkbook()
        Private ReadOnly _estilos As New Dictionary(Of String, ICellStyle)
        Private _sheet As ISheet
        Private _linha As Integer

        Public Sub CreatSingleShet(nome As String)
            _sheet = _workbook.CreateSheet(WorkbookUtil.CreateSafeSheetName(nome))
            _linha = 0
        End Sub

        Public Sub AddRow(cells As Cell(), Optional fontSize As Short = 11, Optional colunaInicial As Integer = 0)
            EscreverLinha(cells, fontSize, colunaInicial, True)
        End Sub

        Public Sub AddRowSemFormatacao(cells As Cell(), Optional fontSize As Short = 11)
            EscreverLinha(cells, fontSize, 0, False)
        End Sub

        Public Function AsByteArray() As Byte()
            Using ms As New MemoryStream()
                _workbook.Write(ms)
                Return ms.ToArray()
            End Using
        End Function

        Private Sub EscreverLinha(cells As Cell(), fontSize As Short, coluna As Integer, formatada As Boolean)
            Dim row = _sheet.CreateRow(_linha)
            For Each c In cells
                Dim estilo = GetEstilo(c, fontSize, formatada)
                For i = 0 To c.ColSpan - 1
                    Dim xc = row.CreateCell(coluna + i)
                    If i = 0 Then xc.SetCellValue(c.Valor)
                    xc.CellStyle = estilo
                Next
                If c.ColSpan > 1 Then _sheet.AddMergedRegion(New CellRangeAddress(_linha, _linha, coluna, coluna + c.ColSpan - 1))
                coluna += c.ColSpan
            Next
            _linha += 1
        End Sub

        Private Function GetEstilo(c As Cell, fontSize As Short, formatada As Boolean) As ICellStyle
            Dim chave = String.Join("|", fontSize, c.Alignment, formatada AndAlso c.ShowBorders, If(formatada, c.ColorIndex, SemCor))
            Dim estilo As ICellStyle = Nothing
            If _estilos.TryGetValue(chave, estilo) Then Return estilo

            estilo = _workbook.CreateCellStyle()
            Dim fonte = _workbook.CreateFont()
            fonte.FontHeightInPoints = fontSize
            estilo.SetFont(fonte)
            estilo.Alignment = c.Alignment
            If formatada AndAlso c.ColorIndex <> SemCor Then
                estilo.FillForegroundColor = c.ColorIndex
                estilo.FillPattern = FillPattern.SolidForeground
            End If
            If formatada AndAlso c.ShowBorders Then
                estilo.BorderTop = BorderStyle.Thin
                estilo.BorderBottom = BorderStyle.Thin
                estilo.BorderLeft = BorderStyle.Thin
                estilo.BorderRight = BorderStyle.Thin
            End If
            _estilos(chave) = estilo
            Return estilo
        End Function
    End Class

End Namespace
