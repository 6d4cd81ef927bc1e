''' <summary>
''' A student in a class: IdAnoAluno is the student's own school year.
''' </summary>
Public Class DL54_TurmaAluno
    Public Property IdAluno As Integer
    Public Property Nome As String
    Public Property Processo As Integer
    Public Property NumeroOrdem As Integer
    Public Property IdAnoAluno As Integer
    Public Property DadosTurma As DL54_Turma
End Class
