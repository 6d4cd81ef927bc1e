' Stand-in for the larger system's InovarServices and InovarProfissionalDAL assemblies: the school
' services that DL54 calls, each filtering EscolaStore by its arguments. InovarMembership is a plain
' sign-in stand-in over the store's users and roles.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Web.Security
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Shared

Namespace InovarServices

    Public Enum NivelEnsino
        <Description("Ensino PRE")> PreEscolar = 1
        <Description("Ensino Ciclo Inicial")> CicloInicial = 2
        <Description("Ensino Ciclo Elementar")> CicloElementar = 3
        <Description("Ensino Progressão das Aprendizagens")> ProgressaoAprendizagens = 4
        <Description("Ensino Ciclo Pleno")> CicloPleno = 5
        <Description("Ensino Profissional")> Profissional = 6
    End Enum

    Public Class ValidationResult
        Public Property IsValid As Boolean
        Public Property Message As String

        Public Shared Function ValidResult() As ValidationResult
            Return New ValidationResult With {.IsValid = True, .Message = ""}
        End Function

        Public Shared Function NotValidResult(message As String) As ValidationResult
            Return New ValidationResult With {.IsValid = False, .Message = message}
        End Function
    End Class

    Public NotInheritable Class InovarMembership
        Private Class Utilizador
            Inherits MembershipUser
            Private ReadOnly _id As Integer
            Private ReadOnly _login As String

            Public Sub New(u As EscolaStore.Utilizador)
                _id = u.Id
                _login = u.Login
            End Sub

            Public Overrides ReadOnly Property ProviderUserKey As Object
                Get
                    Return _id
                End Get
            End Property

            Public Overrides ReadOnly Property UserName As String
                Get
                    Return _login
                End Get
            End Property
        End Class

        Public Shared Function GetAllUsersInRole(role As String) As List(Of MembershipUser)
            Return EscolaStore.Utilizadores.Where(Function(u) u.Papeis.Contains(role)).Select(Function(u) CType(New Utilizador(u), MembershipUser)).ToList()
        End Function

        Public Shared Function GetAllUsers() As List(Of MembershipUser)
            Return EscolaStore.Utilizadores.Select(Function(u) CType(New Utilizador(u), MembershipUser)).ToList()
        End Function
    End Class

    Public NotInheritable Class Zip
        Public Shared Function CompressBytes(ficheiros As Dictionary(Of String, Byte())) As Byte()
            Using ms As New MemoryStream()
                Using arquivo As New ZipArchive(ms, ZipArchiveMode.Create, True)
                    For Each kvp In ficheiros
                        Using entrada = arquivo.CreateEntry(kvp.Key).Open()
                            entrada.Write(kvp.Value, 0, kvp.Value.Length)
                        End Using
                    Next
                End Using
                Return ms.ToArray()
            End Using
        End Function
    End Class

    Public Module StringExtensions
        <Extension>
        Public Function ReplaceInvalidFileNameChars(nome As String, substituto As String) As String
            For Each c In Path.GetInvalidFileNameChars().Concat("<>:""/\|?*")
                nome = nome.Replace(c.ToString(), substituto)
            Next
            Return nome
        End Function
    End Module

End Namespace

Namespace InovarServices.DALDTOs
    Public Class DTOTurmas
        Public Property AppItem_ As AppItem
        Public Property PK_Turma As Integer
        Public Property NomeTurmaComNomeAnoEscolar As String
    End Class

    Public Class DTOAlunoPropostaAvaliacao
        Public Property FK_Aluno As Integer
        Public Property FK_Ano As Integer
        Public Property Nome As String
        Public Property Processo As Integer
        Public Property NumeroOrdem As Integer
        Public Property IdMatricula As Integer
        Public Property FK_SituacaoDaMatricula As Integer
        Public Property SituacaoDaMatricula As String
        Public Property DataSituacaoDaMatricula As String
        Public Property Situacao As String
        Public Property DataSituacao As String
        Public Property NotaProposta1Periodo As String
        Public Property NotaProposta2Periodo As String
        Public Property NotaProposta3Periodo As String

        Friend Sub Preencher(m As EscolaStore.Matricula)
            Dim a = EscolaStore.AlunoDe(m)
            FK_Aluno = a.Id : Nome = a.Nome : Processo = a.Processo
            FK_Ano = EscolaStore.TurmaDe(m.IdTurma).IdAno
            NumeroOrdem = m.NumeroOrdem : IdMatricula = m.Id
            FK_SituacaoDaMatricula = m.IdSituacao : SituacaoDaMatricula = m.Situacao : DataSituacaoDaMatricula = m.DataSituacao
            Situacao = m.SituacaoAluno : DataSituacao = m.DataSituacaoAluno
        End Sub
    End Class

    Public Class DTONomeAnoEscolar
        Public Property PK_NomeAnoEscolar As Integer
        Public Property FK_NivelEnsino As NivelEnsino
        Public Property Designacao As String
        Public Property NomeAbreviadoParaTurma As String
    End Class
End Namespace

Namespace InovarServices.API.Models
    Public Class TurmaSimples
        Public Property Id As Integer
        Public Property Turma As String
        Public Property Nome As String
        Public Property IdAno As Integer
        Public Property Aplicacao As AppItem

        Friend Shared Function De(t As EscolaStore.Turma) As TurmaSimples
            Return New TurmaSimples With {.Id = t.Id, .Turma = t.Turma, .Nome = t.Nome, .IdAno = t.IdAno, .Aplicacao = t.App}
        End Function
    End Class

    Public Class AlunoSimples
        Public Property Id As Integer
        Public Property Nome As String
        Public Property Processo As Integer
        Public Property NumeroOrdem As Integer
        Public Property IdAno As Integer
    End Class
End Namespace

Namespace InovarServices.API.Alunos
    Public NotInheritable Class AlunosService
        ''' <summary>Sorts by order number, then by name.</summary>
        Public Shared Sub SetStudentsSorted(Of T)(ByRef alunos As IEnumerable(Of T), nome As Func(Of T, String), numeroOrdem As Func(Of T, Integer),
                                                  processo As Func(Of T, Integer), app As AppItem, nivel As AppNivel)
            ' The processo, app and nivel arguments are not used in this stub.
            alunos = alunos.OrderBy(numeroOrdem).ThenBy(nome).ToList()
        End Sub
    End Class
End Namespace

Namespace InovarServices.API.Turmas
    Public NotInheritable Class TurmaService
        ''' <summary>
        ''' The app argument is not used in this stub. It returns the distinct students of every
        ''' enrolment in the class.
        ''' </summary>
        Public Shared Function GetIdsAlunosRegularProfissional(idTurma As Integer, app As AppItem) As List(Of Integer)
            Return EscolaStore.MatriculasDaTurma(idTurma).Select(Function(m) m.IdAluno).Distinct().ToList()
        End Function

        Public Shared Function GetAlunosTurma(idTurma As Integer, app As AppItem) As List(Of Models.AlunoSimples)
            Dim turma = EscolaStore.TurmaDe(idTurma)
            If turma Is Nothing OrElse turma.App <> app Then Return New List(Of Models.AlunoSimples)
            Return EscolaStore.MatriculasDaTurma(idTurma).Select(Function(m) New Models.AlunoSimples With {
                .Id = m.IdAluno, .Nome = EscolaStore.AlunoDe(m).Nome, .Processo = EscolaStore.AlunoDe(m).Processo,
                .NumeroOrdem = m.NumeroOrdem, .IdAno = turma.IdAno}).ToList()
        End Function
    End Class

    Public NotInheritable Class TurmaRegularService
        ''' <summary>
        ''' The app argument is not used in this stub. Classes are looked up by id alone.
        ''' </summary>
        Public Shared Function GetNomesTurmas(app As AppItem, idsTurmas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Models.TurmaSimples)
            Return EscolaStore.Turmas.Where(Function(t) idsTurmas.Contains(t.Id)).ToDictionary(Function(t) t.Id, Function(t) Models.TurmaSimples.De(t))
        End Function
    End Class
End Namespace

Namespace InovarServices.EnsinoBasico
    Public Module UtilService
        Public Function CInteger(valor As Object, Optional valorPorOmissao As Integer = 0) As Integer
            Dim result As Integer
            If valor IsNot Nothing AndAlso Integer.TryParse(valor.ToString(), result) Then Return result
            Return valorPorOmissao
        End Function

        Public Function BuildBySubSonic(user As String, ip As String, tamanhoMaximo As Integer) As String
            Dim s = String.Format("{0} ({1})", user, ip)
            Return If(s.Length > tamanhoMaximo, s.Substring(0, tamanhoMaximo), s)
        End Function
    End Module

    Public Class TurmaServiceNovoLayout
        ''' <summary>
        ''' In this stub, idsOfertaTurno is not used. Proposals are matched by enrolment,
        ''' idDisciplina and classic period only.
        ''' </summary>
        Public Function DaListaDeAlunosComPropostasAvaliacao(idTurma As Integer, idsOfertaTurno As List(Of Integer), idDisciplina As Integer) As List(Of DALDTOs.DTOAlunoPropostaAvaliacao)
            Dim result As New List(Of DALDTOs.DTOAlunoPropostaAvaliacao)
            For Each m In EscolaStore.MatriculasDaTurma(idTurma)
                Dim dto As New DALDTOs.DTOAlunoPropostaAvaliacao
                dto.Preencher(m)
                Dim proposta = Function(p As Integer) EscolaStore.Propostas.Where(Function(x) x.IdMatricula = m.Id AndAlso x.IdDisciplina = idDisciplina AndAlso
                                                                                       x.Momento.PeriodoClassico = p).Select(Function(x) x.Nota).FirstOrDefault()
                dto.NotaProposta1Periodo = proposta(1)
                dto.NotaProposta2Periodo = proposta(2)
                dto.NotaProposta3Periodo = proposta(3)
                result.Add(dto)
            Next
            Return result
        End Function
    End Class

    Public Class ProfessorServiceNovoLayout
        Public Function DaListaPksOfertaTurnoProf(idProfessor As Integer, idTurma As Integer, idDisciplina As Integer) As List(Of Integer)
            Return EscolaStore.Ofertas.Where(Function(o) o.IdProfessor = idProfessor AndAlso o.IdTurma = idTurma AndAlso o.IdDisciplina = idDisciplina).Select(Function(o) o.Id).ToList()
        End Function

        Public Function DaListaProfessoresNaDisciplinaETurma(idDisciplina As Integer, idTurma As Integer) As List(Of Integer)
            Return EscolaStore.Ofertas.Where(Function(o) o.IdTurma = idTurma AndAlso o.IdDisciplina = idDisciplina).Select(Function(o) o.IdProfessor).Distinct().ToList()
        End Function
    End Class

    Public Class AlunoService
        ''' <summary>Process number to student id.</summary>
        Public Function DaIdsAlunoPelosProcessos(processos As List(Of Integer), idEscola As Integer) As Dictionary(Of Integer, Integer)
            ' The idEscola argument is not used in this stub.
            Return EscolaStore.Alunos.Where(Function(a) processos.Contains(a.Processo)).ToDictionary(Function(a) a.Processo, Function(a) a.Id)
        End Function

        ''' <summary>Student id to process number.</summary>
        Public Shared Function ProcessoPelosIDsAlunos(idsAlunos As List(Of Integer)) As Dictionary(Of Integer, Integer)
            Return EscolaStore.Alunos.Where(Function(a) idsAlunos.Contains(a.Id)).ToDictionary(Function(a) a.Id, Function(a) a.Processo)
        End Function

        ''' <summary>Each student's class in the school year, from the latest enrolment.</summary>
        Public Shared Function DaTurmasDosAlunos(idsAlunos As List(Of Integer), anoLetivo As Integer) As Dictionary(Of Integer, API.Models.TurmaSimples)
            Dim result As New Dictionary(Of Integer, API.Models.TurmaSimples)
            For Each m In EscolaStore.Matriculas.Where(Function(x) idsAlunos.Contains(x.IdAluno)).OrderBy(Function(x) x.Id)
                Dim t = EscolaStore.TurmaDe(m.IdTurma)
                If t IsNot Nothing AndAlso t.AnoLetivo = anoLetivo Then result(m.IdAluno) = API.Models.TurmaSimples.De(t)
            Next
            Return result
        End Function
    End Class

    Public Class CurriculosServiceNovoLayout
        ''' <summary>
        ''' The idEscola argument is not used in this stub. School years are filtered by level
        ''' alone.
        ''' </summary>
        Public Function DaListaAnosNivelEnsino(nivel As NivelEnsino, idEscola As Integer) As List(Of DALDTOs.DTONomeAnoEscolar)
            Return EscolaStore.AnosEscolares.Where(Function(a) a.Nivel = nivel).Select(Function(a) New DALDTOs.DTONomeAnoEscolar With {
                .PK_NomeAnoEscolar = a.Id, .FK_NivelEnsino = a.Nivel, .Designacao = a.Designacao, .NomeAbreviadoParaTurma = a.NomeAbreviado}).ToList()
        End Function

        Public Shared Function HashNomesDisciplinas(idsDisciplinas As List(Of Integer)) As Dictionary(Of Integer, String)
            Dim result As New Dictionary(Of Integer, String)
            For Each o In EscolaStore.Ofertas.Where(Function(x) idsDisciplinas.Contains(x.IdDisciplina))
                result(o.IdDisciplina) = o.Disciplina
            Next
            Return result
        End Function
    End Class

    Public NotInheritable Class NomeAnoEscolarService
        Public Shared Function FormataNomeAnoAbreviadoTurma(nomeAbreviado As String) As String
            Return nomeAbreviado & ".º"
        End Function
    End Class
End Namespace

Namespace InovarServices.GLOBAL_
    Public Class UtilService
        Public Function CInteger(valor As Object, Optional valorPorOmissao As Integer = 0) As Integer
            Return EnsinoBasico.UtilService.CInteger(valor, valorPorOmissao)
        End Function

        ''' <summary>Situation ids that count as enrolled.</summary>
        Public Function GetSituacoesMatriculado() As List(Of Integer)
            Return New List(Of Integer) From {CInt(DW.RegistrationSituationEnum.Matriculado)}
        End Function
    End Class

    Public Class UtilizadorService
        Public Shared Function HashNomesUtilizadores(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Return EscolaStore.Utilizadores.Where(Function(u) ids.Contains(u.Id)).ToDictionary(Function(u) u.Id, Function(u) u.Nome)
        End Function

        Public Function GetRealUserName(idUtilizador As Integer) As String
            Return EscolaStore.Utilizadores.Where(Function(u) u.Id = idUtilizador).Select(Function(u) u.Nome).FirstOrDefault()
        End Function
    End Class
End Namespace

Namespace InovarServices.GLOBAL_.Profissional
    Public Class DTOAlunosDaDisciplinaDoProfessor
        Public Property FK_Aluno As Integer
        Public Property FK_Ano As Integer
        Public Property NomeAluno As String
        Public Property Processo As Integer
        Public Property NumOrdem As Integer
        Public Property IDMatricula As Integer
        Public Property Situacao As String
    End Class

    Public NotInheritable Class ProfissionalProfessoresService
        Public Shared Function DaListaAlunosTurmaDisciplina(idTurma As Integer, idMatrizCurricular As Integer, idsOfertaTurno As List(Of Integer)) As List(Of DTOAlunosDaDisciplinaDoProfessor)
            ' In this stub, idsOfertaTurno is not used. The matrix only decides whether the
            ' class's enrolments are returned at all, and then every enrolment of the class is
            ' listed.
            If Not EscolaStore.Ofertas.Any(Function(o) o.IdTurma = idTurma AndAlso o.IdMatrizCurricular = idMatrizCurricular) Then Return New List(Of DTOAlunosDaDisciplinaDoProfessor)
            Return EscolaStore.MatriculasDaTurma(idTurma).Select(Function(m) New DTOAlunosDaDisciplinaDoProfessor With {
                .FK_Aluno = m.IdAluno, .FK_Ano = EscolaStore.TurmaDe(idTurma).IdAno, .NomeAluno = EscolaStore.AlunoDe(m).Nome,
                .Processo = EscolaStore.AlunoDe(m).Processo, .NumOrdem = m.NumeroOrdem, .IDMatricula = m.Id, .Situacao = m.Situacao}).ToList()
        End Function

        Public Shared Function DaListaPksOfertaTurnoProf(idProfessor As Integer, idMatrizCurricular As Integer) As List(Of Integer)
            Return EscolaStore.Ofertas.Where(Function(o) o.IdProfessor = idProfessor AndAlso o.IdMatrizCurricular = idMatrizCurricular).Select(Function(o) o.Id).ToList()
        End Function
    End Class
End Namespace

Namespace InovarServices.Semestres
    Public Class DTODisciplina
        Public Property IdDisciplina As Integer
        Public Property IdGrupo As Integer
        Public Property IdTipo As Integer

        Public Sub New()
        End Sub

        Public Sub New(idDisciplina As Integer, idGrupo As Integer, idTipo As Integer)
            Me.IdDisciplina = idDisciplina
            Me.IdGrupo = idGrupo
            Me.IdTipo = idTipo
        End Sub
    End Class

    Public Class DTOPropostaMomento
        Public Property Periodo As OrganizacaoPeriodo
        Public Property NotaProposta As String
    End Class

    Public Class DTOAlunoPropostaAvaliacao
        Inherits DALDTOs.DTOAlunoPropostaAvaliacao
        Public Property Avaliacoes As New List(Of DTOPropostaMomento)
    End Class

    Public NotInheritable Class AvaliacaoPropostasService
        ''' <summary>Each student of the class with the proposals of the offerings' subject for the given moments.</summary>
        Public Shared Function GetPropostas(apenasAtivos As Boolean, idTurma As Integer, idsOfertaTurno As List(Of Integer), idMatrizCurricular As Integer,
                                            momentos As List(Of OrganizacaoPeriodo), filtro1 As String, filtro2 As String) As List(Of DTOAlunoPropostaAvaliacao)
            ' The apenasAtivos, idMatrizCurricular, filtro1 and filtro2 arguments are not used in
            ' this stub.
            Dim idsDisciplinas = EscolaStore.Ofertas.Where(Function(o) idsOfertaTurno.Contains(o.Id)).Select(Function(o) o.IdDisciplina).ToList()
            Dim idsMomentos = momentos.Select(Function(x) x.Id).ToList()
            Dim result As New List(Of DTOAlunoPropostaAvaliacao)
            For Each m In EscolaStore.MatriculasDaTurma(idTurma)
                Dim dto As New DTOAlunoPropostaAvaliacao
                dto.Preencher(m)
                dto.Avaliacoes = EscolaStore.Propostas.Where(Function(p) p.IdMatricula = m.Id AndAlso idsDisciplinas.Contains(p.IdDisciplina) AndAlso idsMomentos.Contains(p.Momento.Id)).
                    Select(Function(p) New DTOPropostaMomento With {.Periodo = p.Momento, .NotaProposta = p.Nota}).ToList()
                result.Add(dto)
            Next
            Return result
        End Function
    End Class
End Namespace

Namespace InovarProfissionalDAL.DAL
    Public Class ProfessorWebServise
        Public Function VerificaDisciplinaDoProfessor(idProfessor As Integer, idOfertaCurricular As Integer) As Boolean
            Return EscolaStore.Ofertas.Any(Function(o) o.IdProfessor = idProfessor AndAlso o.IdOfertaCurricular = idOfertaCurricular)
        End Function
    End Class
End Namespace
