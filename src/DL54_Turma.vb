''' <summary>
''' A class with its application, school-year id and short name. The five-argument constructor
''' reuses the short name as NomeTurmaComAno, while the six-argument one takes a separate display
''' name, as GetTurmasAlunos does with the class's full name.
''' </summary>
Public Class DL54_Turma
    Public Property App As InovarMais.Core.Shared.AppItem
    Public Property IdAno As Integer
    Public Property NomeAno As String
    Public Property IdTurma As Integer
    Public Property Turma As String
    Public Property NomeTurmaComAno As String

    Public Sub New(app As InovarMais.Core.Shared.AppItem, idAno As Integer, nomeAno As String, idTurma As Integer, turma As String)
        Me.New(app, idAno, nomeAno, idTurma, turma, turma)
    End Sub

    Public Sub New(app As InovarMais.Core.Shared.AppItem, idAno As Integer, nomeAno As String, idTurma As Integer, turma As String, nomeTurmaComAno As String)
        Me.App = app
        Me.IdAno = idAno
        Me.NomeAno = nomeAno
        Me.IdTurma = idTurma
        Me.Turma = turma
        Me.NomeTurmaComAno = nomeTurmaComAno
    End Sub
End Class
