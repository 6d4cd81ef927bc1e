''' <summary>
''' A member of the EMAEI team as the services hand it out, with the user's name.
''' </summary>
Public Class DL54_EquipaEMAEI
    Inherits InovarDal.IdentOrmModel.DL54_EquipaEMAEI

    Public Property Nome As String

    Public Sub New(id As Integer, idUtilizador As Integer, inicio As Date, termo As Date, isCoordenador As Boolean)
        MyBase.New(id, idUtilizador, inicio, termo, isCoordenador)
    End Sub
End Class
