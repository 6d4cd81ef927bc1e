''' <summary>
''' A subject paired with its short name, used for listings.
''' </summary>
Public Class DL54_DisciplinaComNome
    Public Property Disciplina As DL54_Disciplina
    Public Property Sigla As String
End Class
