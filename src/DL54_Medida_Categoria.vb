Public Class DL54_Medida_Categoria
    Public Property Id As Integer
    Public Property Descricao As String

    Private Sub New(id As Integer, descr As String)
        Me.Id = id
        Me.Descricao = descr
    End Sub

    ''' <summary>
    ''' Ordered from the lightest to the heaviest, so the highest id is the heaviest category.
    ''' </summary>
    Public Shared Function GetAll() As List(Of DL54_Medida_Categoria)
        Return New List(Of DL54_Medida_Categoria) From {
            New DL54_Medida_Categoria(1, "Medidas universais"),
            New DL54_Medida_Categoria(2, "Medidas seletivas"),
            New DL54_Medida_Categoria(3, "Medidas adicionais")}
    End Function
End Class
