' Stand-in for the larger system's InovarMais libraries: shared enums, extensions, the subject
' offerings of a class and the V3 evaluation API, whose records live in EscolaStore.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace InovarMais.Core.Shared
    Public Enum AppItem
        Regular = 1
        AHH = 2
    End Enum

    Public Enum AppNivel
        ProfessorTurma = 1
    End Enum
End Namespace

Namespace InovarMais.Core.Extensions
    Public Module Extensions
        ''' <summary>Inclusive at both ends.</summary>
        <Extension>
        Public Function IsBetween(value As Date, inicio As Date, fim As Date) As Boolean
            Return value >= inicio AndAlso value <= fim
        End Function

        <Extension>
        Public Function GetDescription(value As [Enum]) As String
            Dim campo = value.GetType().GetField(value.ToString())
            Dim attr = If(campo Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(campo, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(attr Is Nothing, value.ToString(), attr.Description)
        End Function
    End Module
End Namespace

Namespace InovarMais.Core.Extensions.Collections
    Public Module CollectionExtensions
        <Extension>
        Public Function [Try](Of TKey, TValue)(dict As IDictionary(Of TKey, TValue), key As TKey, defaultValue As TValue) As TValue
            Dim value As TValue
            If dict IsNot Nothing AndAlso dict.TryGetValue(key, value) Then Return value
            Return defaultValue
        End Function
    End Module
End Namespace

Namespace InovarMais.Avaliacoes
    Public Enum TiposDeAvaliacaoAPI
        DL54_EficaciaMedidas
        DL54_EficaciaMedidasObs
    End Enum

    Public Class InstrumentosDeAvaliacao

        Public Class OfertasDaTurma
            Public Property IDDisciplina As Integer
            Public Property Disciplina As String
            Public Property Sigla As String
            Public Property IDsOfertaTurno As New List(Of Integer)
            Public Property IDGrupoOpcaoDisciplinar As Integer
            Public Property IdTipo As Integer
            Public Property IDMatrizCurricular As Integer
        End Class

        ''' <summary>
        ''' The app argument is not used in this stub. The offerings are filtered by class only, and
        ''' then grouped by subject and option group.
        ''' </summary>
        Public Shared Function DaDisciplinasDaTurmas(idTurma As Integer, app As Core.Shared.AppItem) As List(Of OfertasDaTurma)
            Return Agrupar(EscolaStore.Ofertas.FindAll(Function(o) o.IdTurma = idTurma))
        End Function

        Public Shared Function DaDisciplinasDaTurmasAlunos(idTurma As Integer, excluirDisciplinasTecnologicas As Boolean) As List(Of OfertasDaTurma)
            Return Agrupar(EscolaStore.Ofertas.FindAll(Function(o) o.IdTurma = idTurma AndAlso Not (excluirDisciplinasTecnologicas AndAlso o.Tecnologica)))
        End Function

        Private Shared Function Agrupar(ofertas As List(Of EscolaStore.Oferta)) As List(Of OfertasDaTurma)
            Return ofertas.GroupBy(Function(o) Tuple.Create(o.IdDisciplina, o.IdGrupo)).Select(Function(g) New OfertasDaTurma With {
                .IDDisciplina = g.First.IdDisciplina, .Disciplina = g.First.Disciplina, .Sigla = g.First.Sigla, .IDsOfertaTurno = g.Select(Function(o) o.Id).ToList(),
                .IDGrupoOpcaoDisciplinar = g.First.IdGrupo, .IdTipo = g.First.IdTipo, .IDMatrizCurricular = g.First.IdMatrizCurricular}).ToList()
        End Function
    End Class
End Namespace

Namespace InovarMais.Avaliacoes.V3

    ''' <summary>What an evaluation record and a descriptive one share.</summary>
    Public MustInherit Class RegistoDeAvaliacao
        Public Property Actividade As String
        Public Property Aluno As String
        Public Property Ano As Integer
        Public Property AnoLectivo As Integer
        Public Property AplicacaoOrigem As Core.Shared.AppItem
        Public Property Data As Date
        Public Property Disciplina As String
        Public Property Escola As Integer
        Public Property Momento As String
        Public Property Professor As String
        Public Property Turma As String
        Public Property Matricula As String
    End Class

    Public Class AvaliacaoDescritiva
        Inherits RegistoDeAvaliacao
        Public Property Descricao As String
    End Class

    Public Class Avaliacao
        Inherits RegistoDeAvaliacao
        Public Property NotaValor As String
        Public Property NotaDescricao As String
    End Class

    Public Class API
        Private ReadOnly _app As Core.Shared.AppItem

        ''' <summary>
        ''' The user argument is not kept in this stub. Only app is stored, and only
        ''' ListarAvaliacoesDoAnoLetivoEActividades filters by it.
        ''' </summary>
        Public Sub New(user As String, app As Core.Shared.AppItem)
            _app = app
        End Sub

        Public Function ListarAvaliacoesDosAlunosDisciplinaAtividadesMomentos(idTurma As Integer, idsAlunos As IEnumerable(Of String), momentos As IEnumerable(Of String),
                                                                            disciplina As String, actividades As IEnumerable(Of String)) As IEnumerable(Of Avaliacao)
            Return EscolaStore.Avaliacoes.Where(Function(a) a.Turma = idTurma.ToString AndAlso idsAlunos.Contains(a.Aluno) AndAlso momentos.Contains(a.Momento) AndAlso
                                                    a.Disciplina = disciplina AndAlso actividades.Contains(a.Actividade)).ToList()
        End Function

        Public Function GetAvaliacoesDescritivasTurma(idTurma As Integer, idsAlunos As IEnumerable(Of String), momentos As IEnumerable(Of String),
                                                      disciplina As String, actividades As IEnumerable(Of String)) As IEnumerable(Of AvaliacaoDescritiva)
            Return EscolaStore.AvaliacoesDescritivas.Where(Function(a) a.Turma = idTurma.ToString AndAlso idsAlunos.Contains(a.Aluno) AndAlso momentos.Contains(a.Momento) AndAlso
                                                               a.Disciplina = disciplina AndAlso actividades.Contains(a.Actividade)).ToList()
        End Function

        Public Function ListarAvaliacoesDaTurmaEActividades(idTurma As Integer, actividades As IEnumerable(Of String)) As IEnumerable(Of Avaliacao)
            Return EscolaStore.Avaliacoes.Where(Function(a) a.Turma = idTurma.ToString AndAlso actividades.Contains(a.Actividade)).ToList()
        End Function

        Public Function GetAvaliacoesDescritivasTurmaActividades(idTurma As Integer, actividades As IEnumerable(Of String)) As IEnumerable(Of AvaliacaoDescritiva)
            Return EscolaStore.AvaliacoesDescritivas.Where(Function(a) a.Turma = idTurma.ToString AndAlso actividades.Contains(a.Actividade)).ToList()
        End Function

        Public Function ListarAvaliacoesDoAnoLetivoEActividades(anoLetivo As Integer, actividades As IEnumerable(Of String)) As IEnumerable(Of Avaliacao)
            Return EscolaStore.Avaliacoes.Where(Function(a) a.AnoLectivo = anoLetivo AndAlso a.AplicacaoOrigem = _app AndAlso actividades.Contains(a.Actividade)).ToList()
        End Function

        Public Function ListarAvaliacoesDoAlunoTurmaMomentoActividade(idAluno As Integer, idTurma As Integer, momento As Integer, actividade As String) As IEnumerable(Of Avaliacao)
            Return EscolaStore.Avaliacoes.Where(Function(a) a.Aluno = idAluno.ToString AndAlso a.Turma = idTurma.ToString AndAlso
                                                    a.Momento = momento.ToString AndAlso a.Actividade = actividade).ToList()
        End Function

        Public Function GetAvaliacoesDescritivasDoAlunoTurmaMomentoActividade(idAluno As Integer, idTurma As Integer, momento As Integer, actividade As String) As IEnumerable(Of AvaliacaoDescritiva)
            Return EscolaStore.AvaliacoesDescritivas.Where(Function(a) a.Aluno = idAluno.ToString AndAlso a.Turma = idTurma.ToString AndAlso
                                                               a.Momento = momento.ToString AndAlso a.Actividade = actividade).ToList()
        End Function

        Public Sub GravarAvaliacoes(avaliacoes As List(Of Avaliacao))
            Gravar(EscolaStore.Avaliacoes, avaliacoes)
        End Sub

        ''' <summary>
        ''' In this stub, apagarVazias and substituir are not used. Each record passed in always
        ''' replaces the stored one with the same student, subject, moment and activity.
        ''' </summary>
        Public Sub GravarAvaliacoesDescritivas(avaliacoes As List(Of AvaliacaoDescritiva), apagarVazias As Boolean, substituir As Boolean)
            Gravar(EscolaStore.AvaliacoesDescritivas, avaliacoes)
        End Sub

        ''' <summary>A save replaces the record of the same student, subject, moment and activity.</summary>
        Private Shared Sub Gravar(Of T As RegistoDeAvaliacao)(guardados As List(Of T), registos As List(Of T))
            For Each av In registos
                guardados.RemoveAll(Function(a) a.Aluno = av.Aluno AndAlso a.Disciplina = av.Disciplina AndAlso a.Momento = av.Momento AndAlso a.Actividade = av.Actividade)
                guardados.Add(av)
            Next
        End Sub
    End Class

End Namespace
