' Stand-in for the larger system's data layer (InovarDal): IdentDataConnection over an SQLite file
' (Mono.Data.Sqlite and Dapper), the ORM entities of the DL54 tables and the school's periods.
Imports System.Linq.Expressions
Imports System.Reflection
Imports Dapper

Namespace InovarDal

    Public NotInheritable Class IdentDataConnection

        ''' <summary>The setting that points the data layer at its database file.</summary>
        Public Shared Property ConnectionString As String = "Data Source=dl54.db"

        Public Shared ReadOnly Property DBFactory As ServiceStack.OrmLite.OrmLiteConnectionFactory
            Get
                Return New ServiceStack.OrmLite.OrmLiteConnectionFactory(ConnectionString)
            End Get
        End Property

        Public Shared Function [Select](Of T)(predicate As Expression(Of Func(Of T, Boolean))) As List(Of T)
            Using conn = DBFactory.OpenDbConnection()
                Return conn.Query(Of T)("select * from " & GetType(T).Name).Where(predicate.Compile()).ToList()
            End Using
        End Function

        Public Shared Function FirstOrDefault(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As T
            Return [Select](predicate).FirstOrDefault()
        End Function

        Public Shared Function Any(Of T)(predicate As Expression(Of Func(Of T, Boolean))) As Boolean
            Return [Select](predicate).Any()
        End Function

        Public Shared Function GetScalar(Of T, TResult)(field As Expression(Of Func(Of T, TResult)), predicate As Expression(Of Func(Of T, Boolean))) As TResult
            Return [Select](predicate).Select(field.Compile()).FirstOrDefault()
        End Function

        Public Shared Sub Save(Of T)(entity As T, userAndIp As String)
            Using conn = DBFactory.OpenDbConnection()
                Save(conn, Nothing, entity, userAndIp)
            End Using
        End Sub

        Public Shared Sub DeleteByIdParam(Of T)(id As Integer)
            Using conn = DBFactory.OpenDbConnection()
                conn.Execute("delete from " & GetType(T).Name & " where Id = @id", New With {id})
            End Using
        End Sub

        Public Shared Function SaveAllWithTransaction(Of T)(items As IEnumerable(Of T), userAndIp As String) As Boolean
            Using conn = DBFactory.OpenDbConnection()
                Using tran = conn.BeginTransaction()
                    Try
                        For Each item In items
                            Save(conn, tran, item, userAndIp)
                        Next
                        tran.Commit()
                        Return True
                    Catch ex As Exception
                        tran.Rollback()
                        Return False
                    End Try
                End Using
            End Using
        End Function

        Private Shared Sub Save(Of T)(conn As IDbConnection, tran As IDbTransaction, entity As T, userAndIp As String)
            Dim tipo = GetType(T)
            Dim pModifiedBy = tipo.GetProperty("ModifiedBy")
            If pModifiedBy IsNot Nothing Then pModifiedBy.SetValue(entity, userAndIp)
            Dim pModifiedOn = tipo.GetProperty("ModifiedOn")
            If pModifiedOn IsNot Nothing Then pModifiedOn.SetValue(entity, CType(Date.Now, Date?))

            Dim pId = tipo.GetProperty("Id")
            Dim colunas = tipo.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanWrite AndAlso p.Name <> "Id").Select(Function(p) p.Name).ToList()

            If CInt(pId.GetValue(entity)) = 0 Then
                Dim sql = String.Format("insert into {0} ({1}) values ({2}); select last_insert_rowid();", tipo.Name,
                                        String.Join(", ", colunas), String.Join(", ", colunas.Select(Function(c) "@" & c)))
                pId.SetValue(entity, CInt(conn.ExecuteScalar(Of Long)(sql, entity, tran)))
            Else
                Dim sql = String.Format("update {0} set {1} where Id = @Id", tipo.Name,
                                        String.Join(", ", colunas.Select(Function(c) c & " = @" & c)))
                conn.Execute(sql, entity, tran)
            End If
        End Sub
    End Class

End Namespace

Namespace InovarDal.IdentOrmModel

    Public Class OrganizacaoPeriodo
        Public Enum TipoPeriodo
            Periodo1 = 1
            Periodo2 = 2
            Periodo3 = 3
        End Enum

        Public Property Id As Integer
        Public Property Designacao As String
        Public Property DesignacaoCurta As String
        Public Property Inicio As Date
        Public Property Fim As Date
        Public Property Intercalar As Boolean
        Public Property PeriodoClassico As TipoPeriodo
    End Class

    Public Class DL54_EquipaEMAEI
        Public Property Id As Integer
        Public Property IDUtilizador As Integer
        Public Property Inicio As Date
        Public Property Termo As Date
        Public Property IsCoordenador As Boolean
        Public Property ModifiedBy As String
        Public Property ModifiedOn As Date?

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, idUtilizador As Integer, inicio As Date, termo As Date, isCoordenador As Boolean)
            Me.Id = id
            Me.IDUtilizador = idUtilizador
            Me.Inicio = inicio
            Me.Termo = termo
            Me.IsCoordenador = isCoordenador
        End Sub
    End Class

    Public Class DL54_ConfigLog
        Public Property Id As Integer
        Public Property AnoLetivo As Integer
        Public Property Data As Date
        Public Property Descricao As String
        Public Property Sucesso As Boolean
        Public Property Utilizador As String
        Public Property IP As String
    End Class

End Namespace
