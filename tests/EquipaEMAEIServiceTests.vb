Imports Dapper
Imports S = DL54.DL54_EquipaEMAEIService

''' <summary>
''' Users live in the school store and team rows in the SQLite table, so each test seeds users and
''' saves members through the service before querying.
''' </summary>
Public Class EquipaEMAEIServiceTests
    Inherits Escola

    Private Const EE = "DOCENTE EDUCAÇÃO ESPECIAL"

    Private Shared Sub Utilizador(id As Integer, nome As String, ParamArray papeis As String())
        EscolaStore.Utilizadores.Add(New EscolaStore.Utilizador With {.Id = id, .Login = "u" & id, .Nome = nome, .Papeis = papeis.ToList})
    End Sub

    Private Shared Function Membro(idU As Integer, ini As Date, ter As Date, Optional coord As Boolean = False) As DL54_EquipaEMAEI
        ' Saves with year 2023, user "ana" and IP "ip1"; the save is expected to write the new row
        ' id back into the returned object.
        Membro = New DL54_EquipaEMAEI(0, idU, ini, ter, coord)
        S.SaveEquipaEMAEI(Membro, 2023, "ana", "ip1")
    End Function

    Private Shared Function Consulta(Of T)(sql As String) As List(Of T)
        ' Opens a connection to the same file the service uses, so raw SQL sees its writes.
        Using c = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection()
            Return c.Query(Of T)(sql).ToList
        End Using
    End Function

    ''' <summary>Rosa (coordinator) and Rui over school year 2023.</summary>
    Private Shared Sub Equipa()
        Utilizador(1, "Rosa", EE) : Utilizador(2, "Rui")
        Membro(1, #9/1/2023#, #8/31/2024#, True) : Membro(2, #9/1/2023#, #8/31/2024#)
    End Sub

    <Fact>
    Public Sub SpecialEducationUsersComeWithNames()
        ' A user counts when the special-education role is any one of their roles.
        Utilizador(1, "Rosa", EE) : Utilizador(2, "Rui", "DIRETOR") : Utilizador(3, "Eva", "DIRETOR", EE)
        Assert.Equal({"1 Rosa", "3 Eva"}, S.GetUtilizadoresEducacaoEspecial().Select(Function(k) k.Key & " " & k.Value))
        EscolaStore.Utilizadores.RemoveAll(Function(x) x.Id <> 2)
        Assert.Empty(S.GetUtilizadoresEducacaoEspecial())
    End Sub

    <Fact>
    Public Sub CandidatesAreAllUsers()
        Utilizador(4, "Eva") : Utilizador(7, "Rui", EE)
        ' Every user is a candidate whatever their roles.
        Assert.Equal({4, 7}, S.GetIdsUtilizadoresParaEquipaEMAEI())
    End Sub

    <Fact>
    Public Sub SchoolYearRunsFromSeptemberToAugust()
        Assert.Equal(Tuple.Create(#9/1/2023#, #8/31/2024#), S.GetMinMaxDates(2023))
    End Sub

    <Fact>
    Public Sub SaveInsertsThenUpdatesStampsAndLogs()
        Dim e = Membro(2, #9/1/2023#, #12/31/2023#)
        Assert.NotEqual(0, e.Id)
        e.Termo = #8/31/2024# : e.IsCoordenador = True
        S.SaveEquipaEMAEI(e, 2024, "rui", "ip2")
        ' One row is updated in place: the date is read back as text, the flag as 1, and
        ' ModifiedBy joins user and IP.
        Assert.Equal({e.Id & " 2024-08-31 00:00:00 1 rui (ip2)"}, Consulta(Of String)("select Id||' '||Termo||' '||IsCoordenador||' '||ModifiedBy from DL54_EquipaEMAEI"))
        ' Each save adds a log row with year, user, IP and success 1, and "(coordenador)" is added
        ' when the flag is set.
        Assert.Equal({"2023 ana ip1 1 EMAEI: gravado o utilizador 2, de 01/09/2023 a 31/12/2023",
                      "2024 rui ip2 1 EMAEI: gravado o utilizador 2 (coordenador), de 01/09/2023 a 31/08/2024"},
                     Consulta(Of String)("select AnoLetivo||' '||Utilizador||' '||IP||' '||Sucesso||' '||Descricao from DL54_ConfigLog"))
    End Sub

    <Fact>
    Public Sub TeamInRangeLeavesOutRowsCrossingIt()
        Equipa()
        ' These rows start or end outside 2023/24, so they are expected to be left out; the others
        ' are ordered by name.
        Membro(2, #8/1/2024#, #9/30/2024#) : Membro(1, #9/1/2024#, #8/31/2025#)
        Assert.Equal({"Rosa", "Rui"}, S.GetEquipaEMAEI(#9/1/2023#, #8/31/2024#).Select(Function(x) x.Nome))
    End Sub

    <Fact>
    Public Sub CoordinatorIsTheOneCoveringTheDay()
        Equipa()
        Assert.Equal("Rosa", S.GetCoordenadorEMAEI(#8/31/2024#).Nome)
        Assert.Equal("Rosa", S.GetNomeCoordenadorEMAEI(#9/1/2023#))
        ' The range is inclusive on both ends: 31 August 2024 still finds Rosa, and the next day
        ' has no coordinator, with Null object and empty name.
        Assert.Null(S.GetCoordenadorEMAEI(#9/1/2024#))
        Assert.Equal("", S.GetNomeCoordenadorEMAEI(#8/31/2023#))
    End Sub

    <Fact>
    Public Sub MembershipHoldsOnLastDayAndMatchesCoordinatorFlag()
        Equipa()
        ' Users 3 and 4 are members until today, for the checks that use the current day.
        Membro(3, Today.AddDays(-9), Today, True) : Membro(4, Today.AddDays(-9), Today)
        Dim d = #8/31/2024 3:00:00 PM#
        ' Afternoon of the last day still counts; the third argument, when given, must equal the
        ' member's coordinator flag, so Rosa fails with False and Rui fails with True.
        Assert.Equal({True, False, False, True, True, False, False},
                     {S.IsEquipaEMAEI(2, d), S.IsEquipaEMAEI(2, d.AddDays(1)), S.IsEquipaEMAEI(2, d, True), S.IsEquipaEMAEI(2, d, False),
                      S.IsCoordenadorEMAEI(1, d), S.IsCoordenadorEMAEI(2, d), S.IsEquipaEMAEI(1, d, False)})
        ' The current checks use today, which lies inside users 3 and 4's rows and outside Rui's
        ' 2023/24 row.
        Assert.Equal({True, True, True, False, True, False, False},
                     {S.IsEquipaEMAEI_Atual(3), S.IsCoordenadorEMAEI_Atual(3), S.IsEquipaEMAEI_Atual(4), S.IsCoordenadorEMAEI_Atual(4),
                      S.IsEquipaOuCoordenadorEMAEI_Atual(4).Item1, S.IsEquipaOuCoordenadorEMAEI_Atual(4).Item2, S.IsEquipaEMAEI_Atual(2)})
        Assert.Equal(Tuple.Create(True, True), S.IsEquipaOuCoordenadorEMAEI_Atual(3))
        Assert.Equal(Tuple.Create(False, False), S.IsEquipaOuCoordenadorEMAEI_Atual(1))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRowAndLogs()
        Dim e = Membro(2, #9/1/2023#, #8/31/2024#, True)
        ' The name and coordinator flag passed in are used only for the log text.
        S.DeleteEquipaEMAEI(e.Id, "Rui", True, 2023, "ana", "ip1")
        Assert.Empty(Consulta(Of Integer)("select Id from DL54_EquipaEMAEI"))
        Assert.Equal("EMAEI: removido Rui (coordenador)", Consulta(Of String)("select Descricao from DL54_ConfigLog").Last)
    End Sub

    <Fact>
    Public Sub RecoveryCopiesExistingUsersRowsOneYearOn()
        Equipa()
        ' User 9 is not in the store, so this row is expected not to be copied.
        Membro(9, #9/1/2023#, #8/31/2024#)
        Assert.False(S.TemRegistosNoAno(2024))
        Assert.True(S.RecuperarDeAno(2023, 2024, "rui", "ip2").IsValid)
        Assert.True(S.TemRegistosNoAno(2024))
        ' The copies get ids above 3 and dates one year on, and they keep the coordinator flag.
        Assert.Equal({"1 2024-09-01 00:00:00 2025-08-31 00:00:00 1 rui (ip2)", "2 2024-09-01 00:00:00 2025-08-31 00:00:00 0 rui (ip2)"},
                     Consulta(Of String)("select IDUtilizador||' '||Inicio||' '||Termo||' '||IsCoordenador||' '||ModifiedBy from DL54_EquipaEMAEI where Id > 3"))
        ' The 2023 rows are left untouched.
        Assert.Equal({"ana (ip1)"}, Consulta(Of String)("select distinct ModifiedBy from DL54_EquipaEMAEI where Id <= 3"))
        Assert.Equal("2024 rui 1 EMAEI: recuperação do ano letivo anterior", Consulta(Of String)("select AnoLetivo||' '||Utilizador||' '||Sucesso||' '||Descricao from DL54_ConfigLog").Last)
    End Sub

    <Fact>
    Public Sub RecoveryIsRefusedWhenTargetHasRowsOrNothingToCopy()
        Membro(9, #9/1/2023#, #8/31/2024#)
        Assert.Equal("Não existem elementos EMAEI a recuperar.", S.RecuperarDeAno(2023, 2024, "rui", "ip2").Message)
        Assert.Equal("Não existem elementos EMAEI a recuperar.", S.RecuperarDeAno(2021, 2022, "rui", "ip2").Message)
        Assert.Equal("Já existem elementos EMAEI configurados, pelo que nada foi alterado.", S.RecuperarDeAno(2022, 2023, "rui", "ip2").Message)
        ' Refusals write no log row, so only the log of the first save remains.
        Assert.Equal(1, Consulta(Of Integer)("select count(*) from DL54_ConfigLog").Single)
    End Sub

    <Fact>
    Public Sub FailedRecoveryIsLoggedAsFailure()
        Equipa()
        ' Consulta is used only to run DDL; the trigger aborts every insert into the team table.
        Consulta(Of Integer)("create trigger t before insert on DL54_EquipaEMAEI begin select raise(abort, 'x'); end")
        Assert.Equal("Não foi possível concluir a operação", S.RecuperarDeAno(2023, 2024, "rui", "ip2").Message)
        ' The failed recovery is still logged, with Sucesso 0.
        Assert.Equal(0, Consulta(Of Integer)("select Sucesso from DL54_ConfigLog").Last)
    End Sub
End Class
