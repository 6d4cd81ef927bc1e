Public Class DL54_Service

    ''' <summary>
    ''' Of the given students, those with an active process in the school year whose measures are all
    ''' decided.
    ''' </summary>
    Public Shared Function GetIdsAlunosComMedidasDecididas(anoLetivo As Integer, idsAlunos As List(Of Integer)) As List(Of Integer)
        If idsAlunos Is Nothing OrElse Not idsAlunos.Any Then Return New List(Of Integer)

        Dim sql = "select distinct p.IdAluno from DL54_Processo p " &
                  " where p.Ativo = 1 and p.AnoLetivo = @anoLetivo and p.IdAluno in @idsAlunos " &
                  " and not exists (select 1 from dl54_ProcessoMedidas pm where pm.IdProcesso = p.Id and pm.Decidida = 0)"
        Using conn = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection
            Return conn.SqlList(Of Integer)(sql, New With {anoLetivo, idsAlunos})
        End Using
    End Function

    Public Shared Function BuildUserAndIp(user As String, ip As String) As String
        Return InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 250)
    End Function

End Class
