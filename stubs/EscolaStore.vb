' Stand-in for the school management system's own data (students, classes, enrolments, school
' years, subject offerings, proposed and final grades, users and roles, saved evaluations): one
' small in-memory store that tests and the example fill and that every stand-in service filters.
Imports InovarMais.Core.Shared

Public NotInheritable Class EscolaStore

    Public Class Aluno
        Public Property Id As Integer
        Public Property Nome As String
        Public Property Processo As Integer
    End Class

    Public Class Turma
        Public Property Id As Integer
        Public Property Turma As String
        Public Property Nome As String
        Public Property IdAno As Integer
        Public Property App As AppItem = AppItem.Regular
        Public Property AnoLetivo As Integer
    End Class

    Public Class Matricula
        Public Property Id As Integer
        Public Property IdAluno As Integer
        Public Property IdTurma As Integer
        Public Property NumeroOrdem As Integer
        Public Property IdSituacao As Integer
        Public Property Situacao As String
        Public Property DataSituacao As String
        Public Property SituacaoAluno As String
        Public Property DataSituacaoAluno As String
    End Class

    Public Class AnoEscolar
        Public Property Id As Integer
        Public Property Designacao As String
        Public Property NomeAbreviado As String
        Public Property Nivel As InovarServices.NivelEnsino
        Public Property Level As DW.LevelEnum
    End Class

    Public Class Oferta
        Public Property Id As Integer
        Public Property IdTurma As Integer
        Public Property IdDisciplina As Integer
        Public Property Disciplina As String
        Public Property Sigla As String
        Public Property IdGrupo As Integer
        Public Property IdTipo As Integer
        Public Property IdMatrizCurricular As Integer
        Public Property IdOfertaCurricular As Integer
        Public Property IdProfessor As Integer
        Public Property Tecnologica As Boolean
    End Class

    Public Class Proposta
        Public Property IdMatricula As Integer
        Public Property IdDisciplina As Integer
        Public Property Momento As InovarDal.IdentOrmModel.OrganizacaoPeriodo
        Public Property Nota As String
    End Class

    Public Class NotaFinal
        Public Property IdMatricula As Integer
        Public Property Periodo As DW.PeriodsEnum
        Public Property Valor As Double
    End Class

    Public Class Utilizador
        Public Property Id As Integer
        Public Property Login As String
        Public Property Nome As String
        Public Property Papeis As New List(Of String)
    End Class

    Public Shared ReadOnly Alunos As New List(Of Aluno)
    Public Shared ReadOnly Turmas As New List(Of Turma)
    Public Shared ReadOnly Matriculas As New List(Of Matricula)
    Public Shared ReadOnly AnosEscolares As New List(Of AnoEscolar)
    Public Shared ReadOnly Ofertas As New List(Of Oferta)
    Public Shared ReadOnly Propostas As New List(Of Proposta)
    Public Shared ReadOnly NotasFinais As New List(Of NotaFinal)
    Public Shared ReadOnly Utilizadores As New List(Of Utilizador)
    Public Shared ReadOnly Avaliacoes As New List(Of InovarMais.Avaliacoes.V3.Avaliacao)
    Public Shared ReadOnly AvaliacoesDescritivas As New List(Of InovarMais.Avaliacoes.V3.AvaliacaoDescritiva)

    Public Shared Sub Limpar()
        Alunos.Clear() : Turmas.Clear() : Matriculas.Clear() : AnosEscolares.Clear() : Ofertas.Clear()
        Propostas.Clear() : NotasFinais.Clear() : Utilizadores.Clear() : Avaliacoes.Clear() : AvaliacoesDescritivas.Clear()
    End Sub

    Friend Shared Function AlunoDe(m As Matricula) As Aluno
        Return Alunos.Find(Function(a) a.Id = m.IdAluno)
    End Function

    Friend Shared Function TurmaDe(idTurma As Integer) As Turma
        Return Turmas.Find(Function(t) t.Id = idTurma)
    End Function

    Friend Shared Function MatriculasDaTurma(idTurma As Integer) As List(Of Matricula)
        Return Matriculas.FindAll(Function(m) m.IdTurma = idTurma)
    End Function
End Class
