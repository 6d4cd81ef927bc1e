Imports System.IO
Imports Dapper

''' <summary>
''' Each test starts on a new SQLite file made from src/DL54.sql and an empty school store, and fills
''' both through these helpers.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service reads the static ConnectionString and the shared EscolaStore, so tests that ran in
''' parallel would overwrite each other; the assembly attribute turns parallel runs off.
''' </summary>
Public MustInherit Class Escola
    Protected Const AnoLetivo As Integer = 2024

    Protected Sub New()
        EscolaStore.Limpar()
        ' xUnit builds a new test class instance per test, and a GUID-named file gives each of
        ' them an empty database.
        InovarDal.IdentDataConnection.ConnectionString = "Data Source=" & Path.Combine(Path.GetTempPath(), "dl54-" & Guid.NewGuid().ToString("N") & ".db")
        Using conn = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection()
            ' The schema script is read from the test output directory, so it must be copied there
            ' at build.
            conn.Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DL54.sql")))
        End Using
    End Sub

    Protected Shared Function Momento(id As Integer, periodo As Integer, inicio As Date, fim As Date) As OrganizacaoPeriodo
        ' Period n gets the names "n.º Período" and "nP", and n is cast to its classic period
        ' type.
        Return New OrganizacaoPeriodo With {.Id = id, .Designacao = periodo & ".º Período", .DesignacaoCurta = periodo & "P",
            .Inicio = inicio, .Fim = fim, .PeriodoClassico = CType(periodo, OrganizacaoPeriodo.TipoPeriodo)}
    End Function

    ''' <summary>
    ''' Ids 11, 12 and 13 are the moments the tests pass to Avaliar as 11, 12 and 13.
    ''' </summary>
    Protected Shared ReadOnly Periodos As New List(Of OrganizacaoPeriodo) From {
        Momento(11, 1, #9/15/2024#, #12/15/2024#), Momento(12, 2, #1/6/2025#, #3/31/2025#), Momento(13, 3, #4/22/2025#, #6/20/2025#)}

    Protected Shared Sub AddTurma(id As Integer, turma As String, idAno As Integer, Optional app As AppItem = AppItem.Regular)
        ' The class name joins year and letter, so class A of year 7 is "7.A".
        EscolaStore.Turmas.Add(New EscolaStore.Turma With {.Id = id, .Turma = turma, .Nome = idAno & "." & turma, .IdAno = idAno, .App = app, .AnoLetivo = AnoLetivo})
    End Sub

    ''' <summary>Adds the student and his enrolment (Id = student id × 10) in the class.</summary>
    Protected Shared Function AddAluno(id As Integer, nome As String, idTurma As Integer, numeroOrdem As Integer, Optional situacao As Integer = 0) As Integer
        ' The process number is 1000 + id, which gives the 1001 and 1002 seen in exports and
        ' statistics.
        EscolaStore.Alunos.Add(New EscolaStore.Aluno With {.Id = id, .Nome = nome, .Processo = 1000 + id})
        EscolaStore.Matriculas.Add(New EscolaStore.Matricula With {.Id = id * 10, .IdAluno = id, .IdTurma = idTurma, .NumeroOrdem = numeroOrdem,
            .IdSituacao = situacao, .Situacao = "Matriculado", .DataSituacao = "15/09/2024"})
        Return id * 10
    End Function

    Protected Shared Sub AddOferta(id As Integer, idTurma As Integer, idDisciplina As Integer, sigla As String, Optional idProfessor As Integer = 0, Optional tecnologica As Boolean = False)
        EscolaStore.Ofertas.Add(New EscolaStore.Oferta With {.Id = id, .IdTurma = idTurma, .IdDisciplina = idDisciplina, .Disciplina = "Disciplina " & sigla, .Sigla = sigla,
            .IdGrupo = 0, .IdTipo = 1, .IdMatrizCurricular = 7, .IdOfertaCurricular = id, .IdProfessor = idProfessor, .Tecnologica = tecnologica})
    End Sub

    ''' <summary>An active process of the school year with one measure per category given.</summary>
    Protected Shared Sub AddProcesso(idAluno As Integer, decidida As Boolean, validacao As Date?, ParamArray categorias As Integer())
        Using conn = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection()
            ' The insert and last_insert_rowid() run on one connection, so the id read back is
            ' this row's.
            Dim idProcesso = conn.ExecuteScalar(Of Long)("insert into DL54_Processo (IdAluno, AnoLetivo, Ativo) values (@idAluno, @AnoLetivo, 1); select last_insert_rowid();", New With {idAluno, AnoLetivo})
            For Each cat In categorias
                ' Each category adds a fresh measure, and all measures of the process share the
                ' same decided flag and validation date; with no categories the process has no
                ' measures.
                Dim idMedida = conn.ExecuteScalar(Of Long)("insert into DL54_Medida (IdCategoria) values (@cat); select last_insert_rowid();", New With {cat})
                conn.Execute("insert into dl54_ProcessoMedidas (IdProcesso, IdMedida, Decidida, DataValidacao) values (@idProcesso, @idMedida, @decidida, @validacao)",
                             New With {idProcesso, idMedida, decidida, validacao})
            Next
        End Using
    End Sub

    Protected Shared Function Avaliar(idAluno As Integer, idTurma As Integer, idAno As Integer, idDisciplina As Integer, momento As Integer,
                                      medidas As DL54_AvaliacaoMedidas, Optional obs As String = "") As DL54_AvaliacaoAlunoDisciplinaMomento
        ' The enrolment matches AddAluno's id × 10, and the class is always built as Regular
        ' whatever application the test later saves under.
        Dim aluno = New DL54_Aluno(idAluno, "", 0) With {.IdMatricula = idAluno * 10, .DadosTurma = New DL54_Turma(AppItem.Regular, idAno, "", idTurma, "")}
        Return New DL54_AvaliacaoAlunoDisciplinaMomento With {.Aluno = aluno, .Disciplina = New DL54_Disciplina(idDisciplina, 0, 1),
            .Avaliacao = New DL54_AvaliacaoMedidasMomento With {.MomentoAvaliacao = momento.ToString, .EficaciaMedidas = medidas, .Obs = obs}}
    End Function
End Class
