''' <summary>
''' A student as the DL54 services pass it around. The constructor sets id, name and process number,
''' and initializers set the rest.
''' </summary>
Public Class DL54_Aluno
    Public Property Id As Integer
    Public Property Nome As String
    Public Property Processo As Integer
    Public Property NumeroOrdem As Integer
    Public Property IdMatricula As Integer
    Public Property DadosTurma As DL54_Turma

    Public Sub New(id As Integer, nome As String, processo As Integer)
        Me.Id = id
        Me.Nome = nome
        Me.Processo = processo
    End Sub
End Class
