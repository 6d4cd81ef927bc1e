' Keeps the EMAEI team records: each row links a user to a period from Inicio to Termo and marks
' whether that user is coordinator. The lookups test whether a date falls within Inicio..Termo,
' inclusive at both ends. Listing and copying work on a school year (1 September to 31 August),
' built by GetMinMaxDates. Display names come from UtilizadorService, one user at a time or in a
' batch through HashNomesUtilizadores. Saves and deletes write a DL54_ConfigLogService entry, and
' RecuperarDeAno copies one year's rows into the next year.
Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices.EnsinoBasico.Utils
Imports System.Linq.Expressions
Imports System.Web.Security

Public Class DL54_EquipaEMAEIService
    Public Shared Function GetUtilizadoresEducacaoEspecial() As Dictionary(Of Integer, String)
        ' With no users in the role, or a Nothing result, the method returns an empty dictionary
        ' and skips the name lookup.
        Dim allUsers = InovarServices.InovarMembership.GetAllUsersInRole("DOCENTE EDUCAÇÃO ESPECIAL")

        If allUsers Is Nothing OrElse allUsers.Any = False Then
            Return New Dictionary(Of Integer, String)
        End If

        ' One batched lookup covers every distinct user id. Try falls back to "" when an id has no
        ' name, so each key still gets an entry.
        Dim hashNomes = InovarServices.GLOBAL_.UtilizadorService.HashNomesUtilizadores(
            allUsers.Select(Function(x) CInt(x.ProviderUserKey)).Distinct)

        ' Grouping by id before ToDictionary means a user who appears twice cannot cause a
        ' duplicate-key exception.
        Return allUsers.
            GroupBy(Function(x) CInt(x.ProviderUserKey)).
            ToDictionary(
                Function(x) x.Key,
                Function(x) hashNomes.Try(x.Key, ""))
    End Function

    ''' <summary>
    ''' For example, 2023 gives 2023-09-01 to 2024-08-31, both at midnight. TemRegistosNoAno and
    ''' RecuperarDeAno use this as the window a row must fall fully inside.
    ''' </summary>
    Public Shared Function GetMinMaxDates(anoLetivo As Integer) As Tuple(Of DateTime, DateTime)
        Dim minDate As New DateTime(anoLetivo, 9, 1)
        Dim maxDate As New DateTime(anoLetivo + 1, 8, 31)

        Return Tuple.Create(minDate, maxDate)
    End Function

    ''' <summary>
    ''' Collects the id of every membership user, not only those in a role. RecuperarDeAno uses this
    ''' list to leave out rows whose user is not among them.
    ''' </summary>
    Public Shared Function GetIdsUtilizadoresParaEquipaEMAEI() As List(Of Integer)
        Dim list = New List(Of Integer)

        For Each item In InovarServices.InovarMembership.GetAllUsers()
            Dim user = DirectCast(item, MembershipUser)

            ' Entries that are Nothing are skipped.
            If user Is Nothing Then
                Continue For
            End If

            ' ProviderUserKey is turned into a string and then into an integer through CInteger.
            list.Add(New InovarServices.GLOBAL_.UtilService().CInteger(CStr(user.ProviderUserKey)))
        Next

        Return list
    End Function

    ''' <summary>
    ''' Returns the IDUtilizador of a coordinator row whose period covers data.
    ''' GetNomeCoordenadorEMAEI treats a result of 0 as meaning there is no coordinator.
    ''' </summary>
    Friend Shared Function GetIdUtilizadorCoordenadorEMAEI(data As DateTime) As Integer
        Return IdentDataConnection.GetScalar(Of IdentOrmModel.DL54_EquipaEMAEI, Integer)(
            Function(x) x.IDUtilizador,
            Function(x) x.IsCoordenador = True AndAlso x.Inicio <= data AndAlso x.Termo >= data)
    End Function
    Public Shared Function GetNomeCoordenadorEMAEI(data As DateTime) As String
        Dim idUtilizador = GetIdUtilizadorCoordenadorEMAEI(data)

        If idUtilizador = 0 Then
            Return String.Empty
        End If

        Return New InovarServices.GLOBAL_.UtilizadorService().GetRealUserName(idUtilizador)
    End Function

    ''' <summary>
    ''' When more than one coordinator row covers data, only the first match is used. The ORM row is
    ''' copied into the service object, and Nome is filled from the real user name.
    ''' </summary>
    Public Shared Function GetCoordenadorEMAEI(data As DateTime) As DL54_EquipaEMAEI
        Dim item = IdentDataConnection.FirstOrDefault(Of IdentOrmModel.DL54_EquipaEMAEI)(
            Function(x) x.IsCoordenador = True AndAlso x.Inicio <= data AndAlso x.Termo >= data)

        If item Is Nothing Then
            Return Nothing
        End If

        Dim result = New DL54_EquipaEMAEI(item.Id, item.IDUtilizador, item.Inicio, item.Termo, item.IsCoordenador)
        result.Nome = New InovarServices.GLOBAL_.UtilizadorService().GetRealUserName(item.IDUtilizador)
        Return result
    End Function

    ''' <summary>
    ''' Item1 says whether the user has a row covering today, and Item2 is that row's coordinator
    ''' flag. When several rows match, the first one decides Item2.
    ''' </summary>
    Public Shared Function IsEquipaOuCoordenadorEMAEI_Atual(idUtilizador As Integer) As Tuple(Of Boolean, Boolean)
        Dim today = Now.Date
        Dim item = IdentDataConnection.FirstOrDefault(Of IdentOrmModel.DL54_EquipaEMAEI)(
            Function(x) x.IDUtilizador = idUtilizador AndAlso x.Inicio <= today AndAlso x.Termo >= today)

        If item Is Nothing Then
            Return Tuple.Create(False, False)
        End If

        Return Tuple.Create(True, item.IsCoordenador)
    End Function

    Public Shared Function IsCoordenadorEMAEI_Atual(idUtilizador As Integer) As Boolean
        Return IsCoordenadorEMAEI(idUtilizador, Now.Date)
    End Function
    ''' <summary>
    ''' Passing True limits the match to coordinator rows for that date.
    ''' </summary>
    Public Shared Function IsCoordenadorEMAEI(idUtilizador As Integer, data As DateTime) As Boolean
        Return IsEquipaEMAEI(idUtilizador, data, True)
    End Function
    Public Shared Function IsEquipaEMAEI_Atual(idUtilizador As Integer) As Boolean
        Return IsEquipaEMAEI(idUtilizador, Now.Date)
    End Function
    Public Shared Function IsEquipaEMAEI(idUtilizador As Integer, data As DateTime) As Boolean
        ' Nothing as coordenador means the coordinator flag is ignored, so any membership row
        ' covering the date counts.
        Return IsEquipaEMAEI(idUtilizador, data, Nothing)
    End Function
    Public Shared Function IsEquipaEMAEI(idUtilizador As Integer, data As DateTime, coordenador As Boolean?) As Boolean
        ' Dropping the time means a data with a time of day is compared as midnight of the same
        ' day.
        Dim sameDay = data.Date

        If coordenador.HasValue Then
            Return IdentDataConnection.Any(Of IdentOrmModel.DL54_EquipaEMAEI)(
                Function(x) x.IDUtilizador = idUtilizador AndAlso x.IsCoordenador = coordenador.Value AndAlso x.Inicio <= sameDay AndAlso x.Termo >= sameDay)
        Else
            Return IdentDataConnection.Any(Of IdentOrmModel.DL54_EquipaEMAEI)(
                Function(x) x.IDUtilizador = idUtilizador AndAlso x.Inicio <= sameDay AndAlso x.Termo >= sameDay)
        End If
    End Function

    ''' <summary>
    ''' A row is listed only if its whole period lies inside inicio..termo. A row that starts before
    ''' inicio or ends after termo is left out.
    ''' </summary>
    Public Shared Function GetEquipaEMAEI(inicio As Date, termo As Date) As List(Of DL54_EquipaEMAEI)
        Dim result = New List(Of DL54_EquipaEMAEI)
        Dim found = IdentDataConnection.Select(Of IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Inicio >= inicio AndAlso x.Termo <= termo)

        If found.Count = 0 Then
            Return result
        End If

        Dim nomesUtilizadores = InovarServices.GLOBAL_.UtilizadorService.HashNomesUtilizadores(
            found.Select(Function(x) x.IDUtilizador).Distinct)

        For Each item In found
            Dim toAdd = New DL54_EquipaEMAEI(item.Id, item.IDUtilizador, item.Inicio, item.Termo, item.IsCoordenador)
            ' When a user id has no name in the batch lookup, Nome stays at its default.
            If nomesUtilizadores.ContainsKey(item.IDUtilizador) Then
                toAdd.Nome = nomesUtilizadores(item.IDUtilizador)
            End If
            result.Add(toAdd)
        Next item

        Return result
    End Function


    ''' <summary>
    ''' The log entry is written before the row is saved. Afterwards the Id from the saved ORM
    ''' object is copied back into toSave, so the caller holds the id the save produced.
    ''' </summary>
    Public Shared Sub SaveEquipaEMAEI(toSave As DL54_EquipaEMAEI, anoLetivo As Integer, user As String, ip As String)
        Dim forSave = New IdentOrmModel.DL54_EquipaEMAEI(toSave.Id, toSave.IDUtilizador, toSave.Inicio, toSave.Termo, toSave.IsCoordenador)
        DL54_ConfigLogService.EMAEI_Gravacao(toSave, anoLetivo, user, ip)
        IdentDataConnection.Save(forSave, DL54_Service.BuildUserAndIp(user, ip))
        toSave.Id = forSave.Id
    End Sub

    ''' <summary>
    ''' nome and coordenador are used only for the log entry written after the delete.
    ''' </summary>
    Public Shared Sub DeleteEquipaEMAEI(id As Integer, nome As String, coordenador As Boolean, anoLetivo As Integer, user As String, ip As String)
        IdentDataConnection.DeleteByIdParam(Of IdentOrmModel.DL54_EquipaEMAEI)(id)
        DL54_ConfigLogService.EMAEI_Removido(nome, coordenador, anoLetivo, user, ip)
    End Sub

    Friend Shared Function TemRegistosNoAno(anoLetivoFrom As Integer) As Boolean
        Dim minMax = GetMinMaxDates(anoLetivoFrom)
        Return IdentDataConnection.Any(Of IdentOrmModel.DL54_EquipaEMAEI)(
            Function(x) x.Inicio >= minMax.Item1 AndAlso x.Termo <= minMax.Item2)
    End Function

    ''' <summary>
    ''' The copy stops without changes if the target year already has any rows, or if the source
    ''' year has no rows left after filtering. Otherwise it shifts the source rows forward one year,
    ''' saves them in one transaction and logs the result.
    ''' </summary>
    Friend Shared Function RecuperarDeAno(anoLetivoFrom As Integer, anoLetivoTo As Integer, user As String, ip As String) As InovarServices.ValidationResult
        Dim minMaxTo = GetMinMaxDates(anoLetivoTo)

        Dim alreadyHasRegistos = IdentDataConnection.Any(Of IdentOrmModel.DL54_EquipaEMAEI)(
            Function(x) x.Inicio >= minMaxTo.Item1 AndAlso x.Termo <= minMaxTo.Item2)

        If alreadyHasRegistos Then
            Return InovarServices.ValidationResult.NotValidResult("Já existem elementos EMAEI configurados, pelo que nada foi alterado.")
        End If

        Dim userAndIp = DL54_Service.BuildUserAndIp(user, ip)

        Dim minMaxFrom = GetMinMaxDates(anoLetivoFrom)
        Dim toTransfer = IdentDataConnection.Select(Of IdentOrmModel.DL54_EquipaEMAEI)(
            Function(x) x.Inicio >= minMaxFrom.Item1 AndAlso x.Termo <= minMaxFrom.Item2)

        If toTransfer.Any() = False Then
            Return InovarServices.ValidationResult.NotValidResult("Não existem elementos EMAEI a recuperar.")
        End If

        Dim idsUtilizadoresParaEquipaEMAEI = GetIdsUtilizadoresParaEquipaEMAEI()
        ' Keeps only source rows whose user is in GetIdsUtilizadoresParaEquipaEMAEI. Rows for any
        ' other user are not copied.
        Dim equipaToRestore = toTransfer.Where(Function(x) idsUtilizadoresParaEquipaEMAEI.Contains(x.IDUtilizador))

        If equipaToRestore.Any = False Then
            Return InovarServices.ValidationResult.NotValidResult("Não existem elementos EMAEI a recuperar.")
        End If

        ' This loop edits the rows of equipaToRestore, the only ones saved. Id is reset to 0 and the
        ' audit fields are cleared, so last year's identity and modification stamps are not
        ' carried into the new year.
        For Each item In equipaToRestore
            item.Id = 0
            ' For example, 2023-09-01 becomes 2024-09-01. AddYears turns 29 February into 28
            ' February.
            item.Inicio = item.Inicio.AddYears(1)
            item.Termo = item.Termo.AddYears(1)

            item.ModifiedBy = ""
            item.ModifiedOn = Nothing
        Next item

        ' Because the save runs as one transaction, ok is False when the batch did not commit.
        Dim ok = IdentDataConnection.SaveAllWithTransaction(equipaToRestore, userAndIp)

        ' The log is written whether or not the save succeeded, with ok = False passed as the
        ' failure flag.
        DL54_ConfigLogService.RecuperarAnoAnterior("EMAEI", anoLetivoTo, ok = False, user, ip)

        If ok = True Then
            Return InovarServices.ValidationResult.ValidResult()
        Else
            Return InovarServices.ValidationResult.NotValidResult("Não foi possível concluir a operação")
        End If
    End Function
End Class
