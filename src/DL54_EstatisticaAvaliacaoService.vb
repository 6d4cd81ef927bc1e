' Loads DL54 evaluation records for a school year, optionally narrowed to certain students, a
' class or a year, and indexes them by evaluation moment. The chart and list methods then read
' that moment index. The chart methods turn it into percentage series per class, per subject or
' per subject and year, one value for each of four effectiveness categories. Each constructor must
' fill _avals before calling GetAvaliacoesMomento, because that method builds the index from
' _avals.
Imports DL54.DL54_EstatisticaAvaliacaoService
Imports DL54.DL54_EstatisticaAvaliacaoService.Dl54_DadosGraficoSerieValores
Imports DL54.DL54_EstatisticaAvaliacaoService.Dl54_DadosGrafico
Imports InovarServices
Imports ServiceStack.Text
Imports DL54.DL54_EstatisticaAvaliacao
Imports InovarServices.EnsinoBasico
Imports InovarDal
Imports InovarServices.Semestres
Imports System.Drawing
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices.API
Imports InovarServices.API.Models

Partial Public Class DL54_EstatisticaAvaliacaoService
    ''' <summary>
    ''' All loaded evaluation records; the constructor replaces this initial empty list with the
    ''' result of GetAvaliacoes.
    ''' </summary>
    Private _avals As New List(Of DL54_EstatisticaAvaliacao)
    ''' <summary>
    ''' Records keyed by Avaliacao.MomentoAvaliacao. An ILookup indexer returns an empty sequence
    ''' for an unknown key, so an unknown momento yields empty results rather than an exception.
    ''' </summary>
    Private _avalsMomento As ILookup(Of String, DL54_EstatisticaAvaliacao)

    ''' <summary>
    ''' Chart payload: each series' Valores holds one value per entry of LegendasSeries, at the same
    ''' index.
    ''' </summary>
    Class Dl54_DadosGrafico
        Property AlunosConsiderados As Integer
        Property LegendasSeries As List(Of String)
        Property ValueSeries As List(Of Dl54_DadosGraficoSerieValores)
        ReadOnly Property TemDados As Boolean
            Get
                ' Early returns in GetDadosGraficoTurmas leave LegendasSeries as Nothing, which
                ' makes this False.
                Return LegendasSeries IsNot Nothing AndAlso LegendasSeries.Any()
            End Get
        End Property
    End Class


    ''' <summary>
    ''' One series per effectiveness category; Valores receives one percentage each time
    ''' FillSeriesTipos runs.
    ''' </summary>
    Class Dl54_DadosGraficoSerieValores
        Property NomeSerie As String
        Property Valores As New List(Of Double)
        Property Cor As Color
        Property Id As Integer

        Sub New()

        End Sub

        ''' <summary>
        ''' Id is later compared with Avaliacao.EficaciaMedidas.Id in FillSeriesTipos to pick the
        ''' records counted for this series.
        ''' </summary>
        Sub New(tipo As DL54_AvaliacaoMedidas, cor As Color)
            Me.NomeSerie = tipo.Descricao
            Me.Cor = cor
            Me.Id = tipo.Id
        End Sub
    End Class
    ''' <summary>
    ''' Process numbers are converted with CInteger, deduplicated and mapped to student ids, taken
    ''' from the values of the returned dictionary. When processos is Nothing, idsAluno stays
    ''' Nothing when it is passed to GetAvaliacoes.
    ''' </summary>
    Sub New(app As InovarMais.Core.Shared.AppItem, anoLetivo As Integer, Optional processos As List(Of String) = Nothing, Optional idTurma As Integer? = Nothing, Optional idAno As Integer? = Nothing)

        Dim idsAluno As List(Of Integer) = Nothing
        If processos IsNot Nothing Then
            Dim processosInt As List(Of Integer) = (From p In processos Select CInteger(p)).Distinct.ToList()
            idsAluno = (New EnsinoBasico.AlunoService).DaIdsAlunoPelosProcessos(processosInt, 1).Values.ToList()
        End If
        _avals = GetAvaliacoes(app, anoLetivo, idsAluno, idTurma, idAno)
        _avalsMomento = GetAvaliacoesMomento(idAno)


    End Sub

    ''' <summary>
    ''' Same as the other constructor, but the caller supplies student ids directly.
    ''' </summary>
    Sub New(app As InovarMais.Core.Shared.AppItem, anoLetivo As Integer, idsAlunos As List(Of Integer), Optional idTurma As Integer? = Nothing, Optional idAno As Integer? = Nothing)
        _avals = GetAvaliacoes(app, anoLetivo, idsAlunos, idTurma, idAno)
        _avalsMomento = GetAvaliacoesMomento(idAno)
    End Sub
    ''' <summary>
    ''' Builds one entry per requested type, holding that type's student list (empty if no student
    ''' matches). A duplicated type in tiposAval simply overwrites the same key.
    ''' </summary>
    Public Function GetAlunosComAvaliacaoMedidasByTipo(momento As String, tiposAval As List(Of DL54_AvaliacaoMedidas)) As Dictionary(Of DL54_AvaliacaoMedidas, List(Of Tuple(Of String, String, List(Of String))))

        Dim dicAlunos As New Dictionary(Of DL54_AvaliacaoMedidas, List(Of Tuple(Of String, String, List(Of String))))
        For Each tip In tiposAval
            Dim alunosAval = GetAlunosComAvaliacaoMedidas(momento, tip)
            dicAlunos(tip) = alunosAval
        Next

        Return dicAlunos
    End Function
    ''' <summary>
    ''' Groups the moment's records by student id and collects the subject names whose category
    ''' matches tipoAval. Students with no match are left out. Each tuple is (process number, name,
    ''' subjects), and a subject appears once per matching record.
    ''' </summary>
    Public Function GetAlunosComAvaliacaoMedidas(momento As String, tipoAval As DL54_AvaliacaoMedidas) As List(Of Tuple(Of String, String, List(Of String)))

        Dim tuples As New List(Of Tuple(Of String, String, List(Of String)))
        For Each grupo In _avalsMomento(momento).GroupBy(Function(x) x.Aluno.Id)
            Dim disciplinas = New List(Of String)
            For Each avl In grupo.Where(Function(x) x.Avaliacao.EficaciaMedidas.Id = tipoAval.Id)
                disciplinas.Add(avl.Disciplina.NomeExtenso)
            Next

            If disciplinas.Any() Then
                ' All records in a group share the student, so the first one supplies process
                ' number and name.
                Dim aval = grupo.First
                tuples.Add(Tuple.Create(aval.Aluno.Processo.ToString, aval.Aluno.Nome, disciplinas))
            End If
        Next

        Return tuples
    End Function

    ''' <summary>
    ''' Builds one chart column per class in the moment, ordered by class name, with a percentage
    ''' per category in each column.
    ''' </summary>
    Public Function GetDadosGraficoTurmas(momento As String) As Dl54_DadosGrafico

        Dim dadosGrafico As New Dl54_DadosGrafico

        Dim avalsLook As ILookup(Of Integer, DL54_EstatisticaAvaliacao) = _avalsMomento(momento).ToLookup(Function(x) x.Turma.IdTurma)
        ' ToLookup returns a lookup even for an empty input, so the emptiness check decides here;
        ' an empty moment returns a payload whose TemDados is False.
        If avalsLook Is Nothing OrElse Not avalsLook.Any() Then Return dadosGrafico

        Dim turmas As List(Of DL54_Turma) = (From grupo In avalsLook Select grupo.First.Turma).ToList()
        If turmas Is Nothing OrElse Not turmas.Any() Then Return dadosGrafico

        Dim legendas As New List(Of String)
        'inicializar tipo
        Dim series As List(Of Dl54_DadosGraficoSerieValores) = GetSeriesTipos()
        ' The ordering by class name fixes the legend order, and therefore the index order of
        ' every series' Valores.
        For Each turma As DL54_Turma In turmas.OrderBy(Function(x) x.Turma)

            Dim avals As List(Of DL54_EstatisticaAvaliacao) = avalsLook(turma.IdTurma).ToList

            If Not avals.Any() Then Continue For

            ' Values are appended before the legend, so after each class every series has exactly
            ' as many values as there are legends.
            FillSeriesTipos(series, avals)

            legendas.Add(turma.Turma)
        Next
        'num referente ao alunos da turma
        Dim NumDeParticipantes = _avalsMomento(momento).Select(Function(x) x.Aluno.Id).Distinct.Count


        Return New Dl54_DadosGrafico With {
            .LegendasSeries = legendas,
            .ValueSeries = series,
            .AlunosConsiderados = NumDeParticipantes
        }

    End Function

    ''' <summary>
    ''' Groups the moment's records by subject and group id. When nomesDisciplinasFiltrar is given,
    ''' only records whose NomeExtenso is in it are kept. Columns follow the order in which each
    ''' subject/group first appears.
    ''' </summary>
    Public Function GetDadosGrafico(momento As String, Optional nomesDisciplinasFiltrar As List(Of String) = Nothing) As Dl54_DadosGrafico

        Dim avalsLook As ILookup(Of Tuple(Of Integer, Integer), DL54_EstatisticaAvaliacao) = _
            _avalsMomento(momento).Where(Function(x) nomesDisciplinasFiltrar Is Nothing OrElse
                                     nomesDisciplinasFiltrar.Contains(x.Disciplina.NomeExtenso)).ToLookup(Function(x) x.Disciplina.ToTupleIdDisciplinaIdGrupo)

        Dim primeiraAvalPorDisciplina = (From grupo In avalsLook Select grupo.First).ToList

        Dim legendas As New List(Of String)
        'inicializar tipo
        Dim series As List(Of Dl54_DadosGraficoSerieValores) = GetSeriesTipos()

        For Each grupoAval In primeiraAvalPorDisciplina
            Dim avals As List(Of DL54_EstatisticaAvaliacao) = avalsLook(grupoAval.Disciplina.ToTupleIdDisciplinaIdGrupo).ToList

            If Not avals.Any() Then Continue For

            FillSeriesTipos(series, avals)


            ' Uses NomeParaLegendas when it has text, otherwise falls back to NomeExtenso.
            Dim labelDisc As String = If(String.IsNullOrEmpty(grupoAval.Disciplina.NomeParaLegendas), grupoAval.Disciplina.NomeExtenso, grupoAval.Disciplina.NomeParaLegendas)

            legendas.Add(labelDisc)

        Next
        'num referente ao alunos da turma
        Dim NumDeParticipantes = avalsLook.SelectMany(Function(x) x).Select(Function(x) x.Aluno.Id).Distinct.Count


        Return New Dl54_DadosGrafico With {
            .LegendasSeries = legendas,
            .ValueSeries = series,
            .AlunosConsiderados = NumDeParticipantes
        }

    End Function

    ''' <summary>
    ''' Keys the records by lower-cased subject name and year id, so subject names match regardless
    ''' of case. Columns are produced with subjects as the outer loop and years as the inner loop. A
    ''' combination with no records is skipped, and its legend would have read "nomeDisc/year name".
    ''' </summary>
    Public Function GetDadosGraficoDisciplinaAnos(momento As String, nomesDisciplinas As List(Of String), idsNomesAnos As Dictionary(Of Integer, String)) As Dl54_DadosGrafico


        Dim avalsLook As ILookup(Of Tuple(Of String, Integer), DL54_EstatisticaAvaliacao) =
            _avalsMomento(momento).ToLookup(Function(x) Tuple.Create(x.Disciplina.NomeExtenso.ToLower, x.Turma.IdAno))

        Dim legendas As New List(Of String)
        'inicializar tipo
        Dim series As List(Of Dl54_DadosGraficoSerieValores) = GetSeriesTipos()

        For Each nomeDisc In nomesDisciplinas
            For Each kvp In idsNomesAnos
                Dim idAno = kvp.Key
                Dim avals As List(Of DL54_EstatisticaAvaliacao) = avalsLook(Tuple.Create(nomeDisc.ToLower, idAno)).ToList

                ' Skipping here means no value is appended, which keeps the series aligned with
                ' the legends.
                If Not avals.Any() Then Continue For

                FillSeriesTipos(series, avals)

                legendas.Add(String.Format("{0}/{1}", nomeDisc, kvp.Value))
            Next
        Next
        'num referente ao alunos da turma
        Dim NumDeParticipantes = _avalsMomento(momento).Select(Function(x) x.Aluno.Id).Distinct.Count


        Return New Dl54_DadosGrafico With {
            .LegendasSeries = legendas,
            .ValueSeries = series,
            .AlunosConsiderados = NumDeParticipantes
        }

    End Function

    ''' <summary>
    ''' Appends one percentage to each series: the share of avals whose category id equals the
    ''' series Id. For example, with 8 records of which 2 are Eficazes, 25 is appended to the
    ''' Eficazes series.
    ''' </summary>
    Private Sub FillSeriesTipos(ByRef series As List(Of Dl54_DadosGraficoSerieValores), avals As List(Of DL54_EstatisticaAvaliacao))

        For Each serieExist In series
            Dim tipo = serieExist.Id
            Dim valor As Double = PercentagemAvaliacoes(avals, Function(x) x.Avaliacao.EficaciaMedidas.Id = tipo)
            serieExist.Valores.Add(valor)
        Next

    End Sub
    ''' <summary>
    ''' Returns four series in a fixed order with fixed colours; this order becomes the order of
    ''' ValueSeries. A new list is made on every call, so separate charts never share Valores lists.
    ''' </summary>
    Private Function GetSeriesTipos() As List(Of Dl54_DadosGraficoSerieValores)
        Dim series As New List(Of Dl54_DadosGraficoSerieValores)
        series.Add(New Dl54_DadosGraficoSerieValores(DL54_AvaliacaoMedidas.NaoAplicavel, Color.Green))
        series.Add(New Dl54_DadosGraficoSerieValores(DL54_AvaliacaoMedidas.Eficazes, Color.LightGreen))
        series.Add(New Dl54_DadosGraficoSerieValores(DL54_AvaliacaoMedidas.PoucoEficazes, Color.Orange))
        series.Add(New Dl54_DadosGraficoSerieValores(DL54_AvaliacaoMedidas.NadaEficazes, Color.Red))
        Return series
    End Function

    ''' <summary>
    ''' An empty or Nothing list gives 0. Otherwise the matching count is turned into a percentage
    ''' rounded to two places, e.g. 3 of 7 gives 42.857… and is rounded to 42.86.
    ''' </summary>
    Private Function PercentagemAvaliacoes(avals As List(Of DL54_EstatisticaAvaliacao), condicaoDividendo As Func(Of DL54_EstatisticaAvaliacao, Boolean)) As Double

        If avals Is Nothing OrElse Not avals.Any() Then Return 0

        Dim dividendo = avals.Where(condicaoDividendo).Count
        Return Math.Round(Percent(dividendo, avals.Count), 2)

    End Function

    Private Shared Function Percent(dividendo As Double, divisor As Double) As Double

        ' Guards the division so a zero divisor yields 0 instead of NaN or Infinity.
        If divisor = 0 Then Return 0

        Return (dividendo / divisor) * 100

    End Function

    ''' <summary>
    ''' When idAno is given and at least one record belongs to that year, only that year's records
    ''' are indexed. When no idAno is given, or no record matches it, all records are indexed.
    ''' </summary>
    Private Function GetAvaliacoesMomento(Optional idAno As Integer? = Nothing) As ILookup(Of String, DL54_EstatisticaAvaliacao)

        If idAno IsNot Nothing AndAlso _avals IsNot Nothing AndAlso _avals.Any(Function(x) x.Turma.IdAno.Equals(idAno)) Then

            Dim turmas = _avals.FindAll(Function(x) x.Turma.IdAno.Equals(idAno))
            If turmas IsNot Nothing AndAlso turmas.Any() Then
                Return turmas.ToLookup(Function(x) x.Avaliacao.MomentoAvaliacao)
            End If
        End If

        Return _avals.ToLookup(Function(x) x.Avaliacao.MomentoAvaliacao)

    End Function

    Private Function GetHashTurmas(app As InovarMais.Core.Shared.AppItem, idsTurmasStr As List(Of String)) As Dictionary(Of String, DL54_Turma)

        ' Empty input returns an empty dictionary without calling the service.
        If idsTurmasStr Is Nothing OrElse Not idsTurmasStr.Any Then Return New Dictionary(Of String, DL54_Turma)
        ' Ids are converted with CInteger and fetched in a single GetNomesTurmas call.
        Dim response As Dictionary(Of Integer, TurmaSimples) = InovarServices.API.Turmas.TurmaRegularService.GetNomesTurmas(app, From x In idsTurmasStr Select CInteger(x))

        ' The result is keyed by the id as a string, with an empty string passed as the third
        ' DL54_Turma argument.
        Return response.ToDictionary(Function(x) x.Key.ToString, Function(z) New DL54_Turma(z.Value.Aplicacao, z.Value.IdAno, "", z.Value.Id, z.Value.Turma, z.Value.Nome))
    End Function

    Private Function BuildDisciplinasFromJson(app As InovarMais.Core.Shared.AppItem, avalsApi As List(Of InovarMais.Avaliacoes.V3.Avaliacao)) As Dictionary(Of String, DL54_DisciplinaSimplesComNome)

        If avalsApi Is Nothing OrElse Not avalsApi.Any() Then Return New Dictionary(Of String, DL54_DisciplinaSimplesComNome)

        ' Records are grouped by their raw Disciplina JSON string, so each distinct string is
        ' deserialized into a DTODisciplina only once.
        Dim disciplinasPorJson = (From tp In avalsApi Group By tp.Disciplina Into Group).ToDictionary(Function(x) x.Disciplina, Function(z) z.Disciplina.FromJson(Of DTODisciplina))
        ' Fetches the names for all subject ids in one call.
        Dim nomesDisciplinas = DL54_Service_PorAplicacao.HashNomesDisciplinas(app, (From y In disciplinasPorJson.Values Select y.IdDisciplina).ToList)

        ' Keys stay the raw JSON strings; a subject whose name is missing gets "" through Try's
        ' default.
        Return disciplinasPorJson.ToDictionary(Function(x) x.Key, Function(z) New DL54_DisciplinaSimplesComNome(z.Value.IdDisciplina, z.Value.IdGrupo, z.Value.IdTipo, nomesDisciplinas.Try(z.Value.IdDisciplina, "")))
    End Function
End Class
