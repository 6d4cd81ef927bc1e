''' <summary>
''' Runs DL54 end to end on one small school: a class of three students with DL54 processes, two
''' subjects, two periods and two users, kept in the stand-ins and in a temporary SQLite file.
''' </summary>
Module Program
    ''' <summary>
    ''' Every later step depends on the order here: the database file and its rows come first, then
    ''' the in-memory school data, then the save that the listing and the Excel export read back.
    ''' </summary>
    Sub Main()
        ' CreateDirectory does nothing when the folder already exists, so the example can run more
        ' than once.
        Dim pasta = Path.Combine(Path.GetTempPath(), "dl54-exemplo")
        Directory.CreateDirectory(pasta)
        ' Deleting the old database gives each run a fresh file, so the inserts below of ids 1 to
        ' 3 do not collide with rows from an earlier run. File.Delete does not fail when the file
        ' is missing.
        File.Delete(Path.Combine(pasta, "dl54.db"))
        ' This is set before any connection is opened, so the services' own DBFactory connections
        ' later point at the same file.
        InovarDal.IdentDataConnection.ConnectionString = "Data Source=" & Path.Combine(pasta, "dl54.db")
        Using conn = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection()
            ' DL54.sql is read from the executable's folder, so it must be copied there; it
            ' creates the tables that the inserts below fill.
            conn.Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DL54.sql")))
            ' One measure, id 1 in category 1, is shared by all three processes.
            conn.Execute("insert into DL54_Medida (Id, IdCategoria) values (@id, @idCategoria)", New With {.id = 1, .idCategoria = 1})
            For Each idAluno In {1, 2, 3}
                ' Each process reuses the student id as its own id, and its only measure is
                ' decided (Decidida = 1), so GetIdsAlunosComMedidasDecididas would return all
                ' three ids for 2024.
                conn.Execute("insert into DL54_Processo (Id, IdAluno, AnoLetivo, Ativo) values (@idAluno, @idAluno, @anoLetivo, 1); " &
                             "insert into dl54_ProcessoMedidas (IdProcesso, IdMedida, Decidida) values (@idAluno, 1, 1)", New With {idAluno, .anoLetivo = 2024})
            Next
        End Using

        ' The class has id 1, school-year id 7 and school year 2024, and it keeps the default App,
        ' Regular.
        EscolaStore.Turmas.Add(New EscolaStore.Turma With {.Id = 1, .Turma = "A", .Nome = "7.º A", .IdAno = 7, .AnoLetivo = 2024})
        For Each a In {Tuple.Create(1, "Ana Sousa"), Tuple.Create(2, "Bruno Lima"), Tuple.Create(3, "Carla Reis")}
            ' Processo is 500 plus the id, giving 501 to 503, the same numbers given to DL54_Aluno
            ' below.
            EscolaStore.Alunos.Add(New EscolaStore.Aluno With {.Id = a.Item1, .Nome = a.Item2, .Processo = 500 + a.Item1})
            EscolaStore.Matriculas.Add(New EscolaStore.Matricula With {.Id = a.Item1, .IdAluno = a.Item1, .IdTurma = 1, .NumeroOrdem = a.Item1, .Situacao = "Matriculado"})
        Next
        ' Only offering 10, Mathematics as subject 1, is passed to the listing below. Its IdGrupo
        ' is left at 0, which matches DL54_Disciplina(1, 0, 1).
        EscolaStore.Ofertas.Add(New EscolaStore.Oferta With {.Id = 10, .IdTurma = 1, .IdDisciplina = 1, .Disciplina = "Matemática", .Sigla = "MAT", .IdTipo = 1})
        EscolaStore.Ofertas.Add(New EscolaStore.Oferta With {.Id = 20, .IdTurma = 1, .IdDisciplina = 2, .Disciplina = "Português", .Sigla = "PORT", .IdTipo = 1})
        EscolaStore.Utilizadores.Add(New EscolaStore.Utilizador With {.Id = 1, .Login = "mrosa", .Nome = "Marta Rosa"})
        EscolaStore.Utilizadores.Add(New EscolaStore.Utilizador With {.Id = 2, .Login = "jpinto", .Nome = "João Pinto"})
        Dim periodos As New List(Of OrganizacaoPeriodo) From {
            New OrganizacaoPeriodo With {.Id = 1, .Designacao = "1.º Período", .DesignacaoCurta = "1P", .Inicio = #9/12/2024#, .Fim = #12/13/2024#, .PeriodoClassico = OrganizacaoPeriodo.TipoPeriodo.Periodo1},
            New OrganizacaoPeriodo With {.Id = 2, .Designacao = "2.º Período", .DesignacaoCurta = "2P", .Inicio = #1/6/2025#, .Fim = #4/4/2025#, .PeriodoClassico = OrganizacaoPeriodo.TipoPeriodo.Periodo2}}

        ' Ratings with notes for Mathematics, 1st period, then the subject's listing.
        Dim turma = New DL54_Turma(AppItem.Regular, 7, "", 1, "A")
        ' The ratings are taken by id - 1, so student 1 gets Eficazes, student 2 PoucoEficazes and
        ' student 3 NadaEficazes, with notes "Nota 1" to "Nota 3".
        Dim notas = {DL54_AvaliacaoMedidas.Eficazes, DL54_AvaliacaoMedidas.PoucoEficazes, DL54_AvaliacaoMedidas.NadaEficazes}
        Dim aGravar = {1, 2, 3}.Select(Function(id) New DL54_AvaliacaoAlunoDisciplinaMomento With {
            .Aluno = New DL54_Aluno(id, "", 500 + id) With {.IdMatricula = id, .DadosTurma = turma},
            .Disciplina = New DL54_Disciplina(1, 0, 1),
            .Avaliacao = New DL54_AvaliacaoMedidasMomento With {.MomentoAvaliacao = "1", .EficaciaMedidas = notas(id - 1), .Obs = "Nota " & id}}).ToList
        Console.WriteLine("Gravação: " & DL54_AvaliacaoMedidasService.SaveAvaliacoesMedidas(AppItem.Regular, 2024, aGravar, "mrosa", "127.0.0.1").IsValid)

        ' The listing asks for class 1, subject 1 and offering 10 in the first period,
        ' periodos(0), which is the moment "1" saved above.
        For Each av In DL54_AvaliacaoMedidasService.GetAvaliacoesPorDisciplina(AppItem.Regular, 2024, 1, 1, {10}.ToList, 0, 1, 0, periodos, periodos(0), False)
            ' Only each student's first evaluation, Avaliacoes(0), is printed.
            Console.WriteLine("{0} {1}: {2} ({3})", av.Aluno.NumeroOrdem, av.Aluno.Nome, av.Avaliacoes(0).EficaciaMedidas.Descricao, av.Avaliacoes(0).Obs)
        Next

        Dim excel = Path.Combine(pasta, "7A.xlsx")
        ' Take(1) limits the workbook to the first period.
        File.WriteAllBytes(excel, DL54_AvaliacaoExcelService.GetExcel(AppItem.Regular, 1, 2024, "7.º A", periodos.Take(1).ToList, False, True))
        Console.WriteLine("Excel: {0} ({1} bytes)", excel, New FileInfo(excel).Length)

        ' The member is user 2, saved as coordinator from 30 days ago to 300 days ahead, so today
        ' falls inside the range that the next line queries.
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(New DL54_EquipaEMAEI(0, 2, Date.Today.AddDays(-30), Date.Today.AddDays(300), True), 2024, "mrosa", "127.0.0.1")
        Console.WriteLine("Coordenador EMAEI hoje: " & DL54_EquipaEMAEIService.GetNomeCoordenadorEMAEI(Date.Today))
    End Sub
End Module
