' Stand-in for the report renderer (Relatorios.Alunos and Telerik.Reporting): not rebuilt, only plain
' data classes holding what DL54 sets for a report's tables and charts.
Namespace Relatorios.Alunos

    Public Class EB209j
        Public Class Dados
            Public Property Tabela As Subreport_TabelaGrafico.Tabela
            Public Property Grafico As Subreport_Grafico.Grafico
        End Class
    End Class

    Public Class Subreport_Grafico
        Public Enum ETipoGrafico
            Colunas
            Barras
        End Enum

        Public Class Grafico
            Public Class DadosGrafico
                Public Property SerieName As String
                Public Property FieldName As String
                Public Property TotalField As Double
            End Class

            Public Property Titulo As String
            Public Property TipoGrafico As ETipoGrafico
            Public Property Dados As List(Of DadosGrafico)
            Public Property PosicaoLegenda As Telerik.Reporting.GraphItemPosition
            Public Property Height As Telerik.Reporting.Drawing.Unit
            Public Property NumericalScaleMax As Double
            Public Property NumericalScaleLabelStep As Double
        End Class
    End Class

    Public Class Subreport_TabelaGrafico
        Public Class Tabela
            Public Class Coluna
                Public Property Texto As String
                Public Property Visivel As Boolean

                Public Sub New(texto As String, visivel As Boolean)
                    Me.Texto = texto
                    Me.Visivel = visivel
                End Sub
            End Class

            Public Class InfoCabecalho
                Public Property Col1 As Coluna
                Public Property Col2 As Coluna
                Public Property Col3 As Coluna
                Public Property Col4 As Coluna
            End Class

            Public Class Linha
                Public Property ValorCol1 As String
                Public Property ValorCol2 As String
                Public Property ValorCol3 As String
                Public Property ValorCol4 As String
            End Class

            Public Property Titulo As String
            Public Property Cabecalho As InfoCabecalho
            Public Property LinhasDaTabela As List(Of Linha)
        End Class
    End Class

End Namespace

Namespace Telerik.Reporting
    Public Enum GraphItemPosition
        Automatica = 0
    End Enum
End Namespace

Namespace Telerik.Reporting.Drawing
    ''' <summary>
    ''' This stub holds only a number, unlike Telerik's Unit, which also carries a unit type such as
    ''' pixels or inches. A height set here therefore keeps no unit.
    ''' </summary>
    Public Structure Unit
        Public ReadOnly Property Value As Double

        Public Sub New(value As Double)
            Me.Value = value
        End Sub
    End Structure
End Namespace
