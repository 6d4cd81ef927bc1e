Public Class DL54_Disciplina
    Public Property Id As Integer
    Public Property IdGrupo As Integer
    Public Property IdTipo As Integer

    Public Sub New(id As Integer, idGrupo As Integer, idTipo As Integer)
        Me.Id = id
        Me.IdGrupo = idGrupo
        Me.IdTipo = idTipo
    End Sub

    ''' <summary>
    ''' The same subject and option group; vocational (AHH) subjects are matched by subject alone.
    ''' </summary>
    Public Function IsEqual(other As DL54_Disciplina, isAHH As Boolean) As Boolean
        Return other IsNot Nothing AndAlso Id = other.Id AndAlso (isAHH OrElse IdGrupo = other.IdGrupo)
    End Function
End Class
