''' <summary>
''' Pairs a moment identifier with an evaluation held as a string.
''' </summary>
Public Class DL54_AvaliacaoMomento
    Public Property MomentoAvaliacao As String
    Public Property Avaliacao As String
End Class
