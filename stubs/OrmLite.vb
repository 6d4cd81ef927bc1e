' Stand-in for ServiceStack.OrmLite (not served): the connection factory and the SqlList extension,
' handed on to Dapper over Mono.Data.Sqlite.
Imports System.Runtime.CompilerServices
Imports Dapper

Namespace ServiceStack.OrmLite

    Public Class OrmLiteConnectionFactory
        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Function OpenDbConnection() As IDbConnection
            Dim conn As New Mono.Data.Sqlite.SqliteConnection(_connectionString)
            conn.Open()
            Return conn
        End Function
    End Class

    Public Module OrmLiteReadApi
        <Extension>
        Public Function SqlList(Of T)(conn As IDbConnection, sql As String, anonType As Object) As List(Of T)
            Return conn.Query(Of T)(sql, anonType).ToList()
        End Function
    End Module

End Namespace
