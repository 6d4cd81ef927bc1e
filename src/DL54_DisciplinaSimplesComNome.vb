''' <summary>
''' A subject with its full name. NomeParaLegendas is left unset, and ToTupleIdDisciplinaIdGrupo
''' gives the subject and group pair as a key.
''' </summary>
Public Class DL54_DisciplinaSimplesComNome
    Inherits DL54_Disciplina

    Public Property NomeExtenso As String
    Public Property NomeParaLegendas As String

    Public Sub New(idDisciplina As Integer, idGrupo As Integer, idTipo As Integer, nome As String)
        MyBase.New(idDisciplina, idGrupo, idTipo)
        Me.NomeExtenso = nome
    End Sub

    Public Function ToTupleIdDisciplinaIdGrupo() As Tuple(Of Integer, Integer)
        Return Tuple.Create(Id, IdGrupo)
    End Function
End Class
