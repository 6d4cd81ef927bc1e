''' <summary>
''' Writes one row per EMAEI change or recovery to the config log table.
''' </summary>
Public Class DL54_ConfigLogService

    ''' <summary>
    ''' This logs a saved team member by user id, with the coordinator flag and the dates as
    ''' day/month/year, and it always records success.
    ''' </summary>
    Public Shared Sub EMAEI_Gravacao(item As DL54_EquipaEMAEI, anoLetivo As Integer, user As String, ip As String)
        Gravar(anoLetivo, String.Format("EMAEI: gravado o utilizador {0}{1}, de {2:dd/MM/yyyy} a {3:dd/MM/yyyy}", item.IDUtilizador,
                                        If(item.IsCoordenador, " (coordenador)", ""), item.Inicio, item.Termo), True, user, ip)
    End Sub

    ''' <summary>
    ''' A removal is logged by the member's name, not by id.
    ''' </summary>
    Public Shared Sub EMAEI_Removido(nome As String, coordenador As Boolean, anoLetivo As Integer, user As String, ip As String)
        Gravar(anoLetivo, String.Format("EMAEI: removido {0}{1}", nome, If(coordenador, " (coordenador)", "")), True, user, ip)
    End Sub

    ''' <summary>
    ''' Sucesso is the inverse of comErro, so a failed recovery is still logged, with Sucesso false.
    ''' </summary>
    Public Shared Sub RecuperarAnoAnterior(modulo As String, anoLetivo As Integer, comErro As Boolean, user As String, ip As String)
        Gravar(anoLetivo, modulo & ": recuperação do ano letivo anterior", Not comErro, user, ip)
    End Sub

    ''' <summary>
    ''' All three public methods end here. Each writes one DL54_ConfigLog row, stamped with the
    ''' local time and saved under the user and IP combined by BuildUserAndIp.
    ''' </summary>
    Private Shared Sub Gravar(anoLetivo As Integer, descricao As String, sucesso As Boolean, user As String, ip As String)
        Dim log As New InovarDal.IdentOrmModel.DL54_ConfigLog With {
            .AnoLetivo = anoLetivo, .Data = Date.Now, .Descricao = descricao, .Sucesso = sucesso, .Utilizador = user, .IP = ip}
        InovarDal.IdentDataConnection.Save(log, DL54_Service.BuildUserAndIp(user, ip))
    End Sub

End Class
