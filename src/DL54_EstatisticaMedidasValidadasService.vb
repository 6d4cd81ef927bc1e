' Builds the data for a statistics report on students with decided DL54 measures in an active
' process for one school year, comparing them with the warehouse's whole student population. The
' constructor does all loading in a fixed order: it turns the given periods into dated evaluation
' moments, reads each student's measures and class from the database, tags each measure with the
' moment it was validated in, and then loads the warehouse. GetDadosRelatorio runs
' GetDistribuicoes over that shared state. It gets counts and percentages per moment, cycle, year,
' class and measure category, plus pass rates and grade statistics from the warehouse. It then
' turns each distribution into table rows and chart points for the report subreports.
Imports Relatorios.Alunos
Imports Relatorios.Alunos.Subreport_Grafico.Grafico
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports InovarServices
Imports InovarServices.EnsinoBasico
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports ServiceStack.OrmLite
Imports DW

Public Class DL54_EstatisticaMedidasValidadasService

#Region "Propriedades"

    ''' <summary>
    ''' One entry per student that GetTurmasAlunos returns a class for. Filled once by GetDados and
    ''' only read afterwards.
    ''' </summary>
    Private _dados As New List(Of AlunoTurmaMedidas)
    ''' <summary>
    ''' Moments that have a warehouse period, sorted by start date. Each Ordem is 1-based, and 0 is
    ''' left for measures with no moment.
    ''' </summary>
    Private _momentos As New List(Of MomentoComDW)
    Private _anoLetivo As Integer
    Private _azores As Boolean = False
    Private _nifEscola As String = ""
    ''' <summary>
    ''' Warehouse built for the whole year. Every moment reads the same student list from it and
    ''' picks the period it needs through MomentoComDW.MomentoDW.
    ''' </summary>
    Private _dw As DW.WareHouse

#End Region

#Region "Construtor"

    ''' <summary>
    ''' The order matters. GetDados needs _momentos to tag measures, and GetDataWareHouse reads
    ''' _anoLetivo, so both must be set before those calls.
    ''' </summary>
    Public Sub New(anoLetivo As Integer, momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo))
        _anoLetivo = anoLetivo
        _momentos = GetMomentosDw(momentos)
        GetDados(anoLetivo)
        _dw = GetDataWareHouse()

    End Sub

#End Region

#Region "Dados"

    ''' <summary>
    ''' Builds _dados. For each student it keeps one Helper per distinct validation date, holding
    ''' the highest category decided on that date, and gives each one the order of the moment whose
    ''' window holds that date.
    ''' </summary>
    Private Sub GetDados(anoLetivo As Integer)

        Dim alunosProcesso As New List(Of AlunoTurmaMedidas)

        Dim sql As String
        Using conn = InovarDal.IdentDataConnection.DBFactory.OpenDbConnection
            ' The grouping by student and validation date collapses several measures validated
            ' together into one row with the maximum IdCategoria. The alias lets OrmLite fill
            ' Helper.IdCategoria.
            sql = "Select p.IdAluno, pm.DataValidacao, max(m.IdCategoria) as idCategoria " & _
                   " from dl54_ProcessoMedidas pm " & _
                   " join DL54_Processo p on p.Id = pm.IdProcesso " & _
                   " join DL54_Medida m on m.Id = pm.IdMedida  " & _
                   " where decidida = 1 and p.ativo= 1 and p.AnoLetivo = @anoLetivo " & _
                   " group by p.IdAluno, pm.DataValidacao " & _
                   " order by IdAluno "
            Dim lst = conn.SqlList(Of Helper)(sql, New With {.AnoLetivo = anoLetivo})
            Dim idsAlunos As List(Of Integer) = lst.Select(Function(x) x.IdAluno).Distinct.ToList

            ' Only students returned here (keyed by student id) make it into _dados. Students with
            ' measures but no class for the year are dropped.
            Dim alunosComTurma = DL54_Service_PorAplicacao.GetTurmasAlunos(idsAlunos, anoLetivo, True)
            Dim medidasPorAluno = lst.ToLookup(Function(x) x.IdAluno)

            Dim processoPeloAluno = InovarServices.EnsinoBasico.AlunoService.ProcessoPelosIDsAlunos(idsAlunos)

            For Each al In alunosComTurma
                ' A Lookup gives an empty sequence for a missing key, so a student with a class
                ' but no rows gets an empty Medidas list instead of an error.
                Dim listaMedidas = medidasPorAluno(al.Key).ToList
                ' Students with no process number get Processo 0. That later becomes the string
                ' "0" when matched against warehouse student numbers.
                alunosProcesso.Add(New AlunoTurmaMedidas With {.TurmaAluno = al.Value, .Medidas = listaMedidas, .Processo = processoPeloAluno.Try(al.Key, 0)})
            Next

            For Each momento In _momentos
                ' The loop variable is a measure, not a student. Moments are visited in order and
                ' later matches overwrite earlier ones, so when two windows share a boundary date,
                ' the later moment keeps the measure if IsBetween counts both ends.
                For Each aluno In alunosProcesso.SelectMany(Function(x) x.Medidas).Where(Function(z) z.DataValidacao.HasValue AndAlso z.DataValidacao.Value.IsBetween(momento.DataInicio, momento.DataFim))
                    aluno.MomentoAvaliacao = momento.Ordem
                Next
            Next

            ' The last entry of _momentos is the latest moment (0 when no moment has a warehouse
            ' period). Only measures with no validation date get this order. Dated measures that
            ' fell outside every window keep 0, and since every filter uses "<=", they count in
            ' every moment.
            Dim ultimoMomento As Integer = _momentos.Select(Function(x) x.Ordem).LastOrDefault
            For Each aluno In alunosProcesso.SelectMany(Function(x) x.Medidas).Where(Function(z) z.MomentoAvaliacao = 0)
                If Not aluno.DataValidacao.HasValue Then
                    aluno.MomentoAvaliacao = ultimoMomento
                End If
            Next

            _dados = alunosProcesso

        End Using

    End Sub

#End Region

#Region "Relatório"

    ''' <summary>
    ''' The report data of every distribution, from one run of GetDistribuicoes: tables and charts by
    ''' moment, cycle and year, then per moment the charts by class of each year and by measure category,
    ''' the pass rates, and the basic (scale of 5) and secondary (scale of 20) averages, minima and maxima.
    ''' </summary>
    Public Function GetDadosRelatorio() As List(Of Relatorios.Alunos.EB209j.Dados)
        Dim dist = GetDistribuicoes()
        Dim result As New List(Of Relatorios.Alunos.EB209j.Dados)
        ' Wraps each chart in its own report item, so every chart in a list becomes a separate
        ' entry in the result.
        Dim graficos = Sub(lst As IEnumerable(Of Subreport_Grafico.Grafico)) result.AddRange(lst.Select(Function(g) New Relatorios.Alunos.EB209j.Dados With {.Grafico = g}))

        ' Yields one table with a with/without-measures row per moment, plus one chart per moment
        ' with the two columns "Alunos com medidas" and "Alunos sem medidas".
        Dim porMomento = ToReportTableAndChartsByMomento("Alunos com medidas por momento", "Momento", dist.Momento, Subreport_Grafico.ETipoGrafico.Colunas)
        result.Add(porMomento.Item1)
        graficos(porMomento.Item2)
        result.Add(ToReportTableAndChart("Alunos com medidas por ciclo", "Ciclo", dist.Ciclo, Subreport_Grafico.ETipoGrafico.Colunas))
        result.Add(ToReportTableAndChart("Alunos com medidas por ano", "Ano", dist.Ano, Subreport_Grafico.ETipoGrafico.Colunas))
        ' AnoTurma and TipoMedidas are keyed by period, so this adds one chart per moment, titled
        ' with the prefix plus the period's short name.
        graficos(ToReportCharts("Alunos com medidas por turma (%) - ", Subreport_Grafico.ETipoGrafico.Barras, dist.AnoTurma, Nothing))
        graficos(ToReportCharts("Alunos por tipo de medida (%) - ", Subreport_Grafico.ETipoGrafico.Barras, dist.TipoMedidas, Nothing))
        ' Positivas is a single list with one DadosT per moment, so all moments share one chart.
        ' Each moment is a category with one series per student group.
        result.Add(ToReportChart("Percentagem de positivas", Subreport_Grafico.ETipoGrafico.Colunas, dist.Positivas, Nothing))
        ' The scale maximum of 5 matches basic-education grades, and the secondary charts below
        ' use 20. For these charts, Percentagem holds a grade.
        graficos(ToReportCharts("Ensino básico - média - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MediasBasico, Nothing, 5))
        graficos(ToReportCharts("Ensino básico - mínima - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MinimasBasico, Nothing, 5))
        graficos(ToReportCharts("Ensino básico - máxima - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MaximasBasico, Nothing, 5))
        graficos(ToReportCharts("Ensino secundário - média - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MediasSecundario, Nothing, 20))
        graficos(ToReportCharts("Ensino secundário - mínima - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MinimasSecundario, Nothing, 20))
        graficos(ToReportCharts("Ensino secundário - máxima - ", Subreport_Grafico.ETipoGrafico.Colunas, dist.MaximasSecundario, Nothing, 20))
        Return result
    End Function

#End Region

#Region "Distribuições"

    Private Function GetDistribuicoes() As Distribuicoes
        ' Students in these enrolment situations are left out of the warehouse population used as
        ' the denominator and for the grade statistics.
        Dim situacoesExcluidas = {DW.RegistrationSituationEnum.Transferido, DW.RegistrationSituationEnum.TransferidoSemHorario, DW.RegistrationSituationEnum.Anulado, DW.RegistrationSituationEnum.RetidoPorExclusaoPorFaltas}

        Dim resultado As New Distribuicoes
        ' The cycle and year distributions already loop over all moments inside them, so they are
        ' built once, before the per-moment loop.
        resultado.Ciclo = GetDistribuicaoCiclo()
        resultado.Ano = GetDistribuicaoAnos()

        For Each momento In _momentos
            Dim periodo = momento.Momento
            Dim ordem = momento.Ordem

            ' This is cumulative. A student counts in a moment if any measure has order at most
            ' that moment's, so moment 2 also includes students first validated in moment 1.
            Dim alunosComMedidasNoMomento = _dados.Where(Function(x) x.Medidas.Any(Function(z) z.MomentoAvaliacao <= ordem)).ToList
            Dim totComMedidasMomento As Integer = CountAlunosDistinct(alunosComMedidasNoMomento)

            'Alunos do momento segundo o wh
            Dim alunosMomentoDW = _dw.Students.Where(Function(x) Not situacoesExcluidas.Contains(x.Matricula.Situation)).ToList
            ' The filter does not depend on the moment, so every moment gets the same warehouse
            ' total. Only the with-measures count grows over time.
            Dim totalAlunosMomentoDW As Integer = alunosMomentoDW.CountDistinct

            resultado.Momento.Add(GetDistribuicaoMomento(momento.Momento, totComMedidasMomento, totalAlunosMomentoDW))
            resultado.AnoTurma(periodo) = GetDistribuicaoAnosTurmas(alunosComMedidasNoMomento, totComMedidasMomento)
            ' The moment's order is passed on so the category count can look back through earlier
            ' moments for each student.
            resultado.TipoMedidas(periodo) = GetDistribuicaoTipoMedidas(alunosComMedidasNoMomento, totComMedidasMomento, ordem)

            ' Fills Positivas and the grade dictionaries of resultado in place. The return value
            ' is not needed.
            GetDistribuicoesAvaliacoesDW(resultado, momento, alunosMomentoDW)

        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Holds every distribution for one report run. Whole-year series are plain lists. Series with
    ''' one chart per moment are keyed by the period.
    ''' </summary>
    Private Class Distribuicoes
        Public Property Momento As New List(Of DadosT)
        Public Property Ciclo As New List(Of DadosT)
        Public Property Ano As New List(Of DadosT)
        Public Property AnoTurma As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property TipoMedidas As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property Positivas As New List(Of DadosT)
        Public Property MediasBasico As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property MinimasBasico As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property MaximasBasico As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property MediasSecundario As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property MinimasSecundario As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
        Public Property MaximasSecundario As New Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT))
    End Class

    'classe auxiliar para dados que vêm da BD
    Private Class AlunoTurmaMedidas
        ''' <summary>
        ''' Process number from ProcessoPelosIDsAlunos, or 0 when the student has none. It is
        ''' compared as text with the warehouse student Number.
        ''' </summary>
        Public Property Processo As Integer
        Public Property TurmaAluno As DL54_TurmaAluno
        Public Property Medidas As New List(Of Helper)
    End Class

    ''' <summary>
    ''' One row of the measures query, meaning one student and one validation date. MomentoAvaliacao
    ''' is not read from the database: it starts at 0 and GetDados sets it.
    ''' </summary>
    Private Class Helper
        Public Property IdAluno As Integer
        Public Property DataValidacao As DateTime?
        Public Property IdCategoria As Integer

        'prop auxiliar para agrupar por momento
        Public Property MomentoAvaliacao As Integer

    End Class

    ''' <summary>
    ''' Compares two groups, all students and students whose process has a measure up to this
    ''' moment. Each group appends one value to the pass-rate entry and to each basic and secondary
    ''' mean/min/max entry, so each chart shows the groups side by side.
    ''' </summary>
    Private Function GetDistribuicoesAvaliacoesDW(dist As Distribuicoes, m As MomentoComDW, alunos As List(Of DW.Entities.Student)) As Distribuicoes
        Dim momento = m.Momento
        Dim ordem = m.Ordem
        Dim momentoDW = m.MomentoDW

        Dim basico = DW.LevelEnum.GetLevelsBetween(DW.LevelEnum.Y4, DW.LevelEnum.Y9)
        Dim secundario = DW.LevelEnum.AnosSecundario.Concat(DW.LevelEnum.AnosProfissional)
        ' Process numbers become strings to match the warehouse student Number used in the
        ' Contains check below.
        Dim processosComMedidas = _dados.Where(Function(x) x.Medidas.Any(Function(z) z.MomentoAvaliacao <= ordem)).Select(Function(x) x.Processo.ToString).Distinct.ToList()

        Dim intervaloPositivas = New DadosT With {.Descricao = momento.DesignacaoCurta}
        Dim intervaloBasico As Tuple(Of DadosT, DadosT, DadosT) = Nothing
        Dim intervaloSecundario As Tuple(Of DadosT, DadosT, DadosT) = Nothing

        'percentagem positivas e notas
        Dim alunosPorGrupo As New Dictionary(Of String, List(Of DW.Entities.Student))
        alunosPorGrupo("Todos os alunos") = alunos
        ' Keeps only warehouse students whose Number is among the processes with measures up to
        ' this moment. The count can differ from the database-side count because the match is by
        ' process number, not student id.
        alunosPorGrupo("Alunos com medidas") = alunos.Where(Function(x) processosComMedidas.Contains(x.Number)).ToList

        For Each kvp In alunosPorGrupo

            ' Professional-course years are removed only for the pass rate. The secondary grade
            ' statistics below include them.
            Dim alunosNesseGrupo As List(Of DW.Entities.Student) = kvp.Value.FindAll(Function(x) Not DW.LevelEnum.AnosProfissional.Contains(x.Matricula.Level))

            'positivas
            intervaloPositivas.Valores.Add(New HelperValores() With {.Descricao = "% positivas (" & kvp.Key.ToLower & ")", .Percentagem = alunosNesseGrupo.PercentagemNotasPositivas(momentoDW)})

            'basico
            Dim alunosBasico As List(Of DW.Entities.Student) = kvp.Value.FindAll(Function(x) basico.Contains(x.Matricula.Level))
            ' The tuple is created by FillMediaMinMax on the first group and reused for the
            ' second, which is why it is passed ByRef.
            FillMediaMinMax(intervaloBasico, alunosBasico, momentoDW, kvp.Key)

            'secundário
            Dim alunosSecundario As List(Of DW.Entities.Student) = kvp.Value.FindAll(Function(x) secundario.Contains(x.Matricula.Level))
            FillMediaMinMax(intervaloSecundario, alunosSecundario, momentoDW, kvp.Key)
        Next

        dist.Positivas.Add(intervaloPositivas)
        If Not intervaloBasico Is Nothing Then
            dist.MediasBasico(momento) = {intervaloBasico.Item1}.ToList
            dist.MinimasBasico(momento) = {intervaloBasico.Item2}.ToList
            dist.MaximasBasico(momento) = {intervaloBasico.Item3}.ToList
        End If

        If Not intervaloSecundario Is Nothing Then
            dist.MediasSecundario(momento) = {intervaloSecundario.Item1}.ToList
            dist.MinimasSecundario(momento) = {intervaloSecundario.Item2}.ToList
            dist.MaximasSecundario(momento) = {intervaloSecundario.Item3}.ToList
        End If

        Return dist

    End Function

    ''' <summary>
    ''' Appends one mean, one minimum and one maximum value, each labelled descr, to the three
    ''' series in target. ByRef lets the tuple created on the first call reach the caller.
    ''' </summary>
    Private Sub FillMediaMinMax(ByRef target As Tuple(Of DadosT, DadosT, DadosT), alunos As List(Of DW.Entities.Student), p As DW.PeriodsEnum, descr As String)

        ' The three DadosT are created only once, so values from later calls pile up on the same
        ' series instead of replacing them.
        If target Is Nothing Then
            target = Tuple.Create(New DadosT With {.Descricao = "Avaliação média"},
               New DadosT With {.Descricao = "Avaliação mínima"},
               New DadosT With {.Descricao = "Avaliação máxima"})
        End If

        ' Item1 of the returned pair is used as the minimum and Item2 as the maximum.
        Dim minmax = alunos.GetMinMaxNotasNumericas(p)

        target.Item1.Valores.Add(New HelperValores() With {.Descricao = descr, .Percentagem = alunos.MediaNotasNumericas(p)})
        target.Item2.Valores.Add(New HelperValores() With {.Descricao = descr, .Percentagem = minmax.Item1})
        target.Item3.Valores.Add(New HelperValores() With {.Descricao = descr, .Percentagem = minmax.Item2})

    End Sub

    ''' <summary>
    ''' Builds one table row and chart group for a moment, with the counts of students with and
    ''' without measures as shares of the warehouse total.
    ''' </summary>
    Private Function GetDistribuicaoMomento(momento As InovarDal.IdentOrmModel.OrganizacaoPeriodo, totComMedidasMomento As Integer, totalAlunosMomentoDW As Integer) As DadosT

        Dim resultado As New DadosT With {
            .Id = momento.Id,
            .Descricao = momento.DesignacaoCurta
        }

        Dim totSemMedidas As Integer

        Dim valComMedidas As New HelperValores() With {
            .Descricao = "Nº de alunos com medidas",
            .DescricaoGrafico = "Alunos com medidas",
            .Total = totComMedidasMomento,
            .Percentagem = Percent(totComMedidasMomento, totalAlunosMomentoDW)
            }

        resultado.Valores.Add(valComMedidas)

        ' Example: with 30 students with measures and a warehouse total of 200, this gives 170
        ' without, and the percentages are 15 and 85.
        totSemMedidas = totalAlunosMomentoDW - totComMedidasMomento

        resultado.Valores.Add(New HelperValores() With {
            .Descricao = "Nº de alunos sem medidas",
            .DescricaoGrafico = "Alunos sem medidas",
            .Total = totSemMedidas,
            .Percentagem = Percent(totSemMedidas, totalAlunosMomentoDW)
            })

        Return resultado

    End Function

#End Region

#Region "Distribuições por..."

    ''' <summary>
    ''' One row per education level from GetNiveisEAnos, with one value per moment holding the
    ''' cumulative count of students with measures in that level's years.
    ''' </summary>
    Private Function GetDistribuicaoCiclo() As List(Of DadosT)
        Dim resultado As New List(Of DadosT)

        For Each nivel In GetNiveisEAnos()
            ' The level description loses its "Ensino " prefix. The "PRE" code is replaced by a
            ' readable name.
            Dim descricao = nivel.Key.GetDescription.Replace("Ensino ", "")
            If descricao = "PRE" Then descricao = "Pré-escolar"

            Dim cicloEAnos = New DadosT With {.Id = nivel.Key, .Descricao = descricao}
            Dim anos = nivel.Value.Select(Function(x) x.PK_NomeAnoEscolar).Distinct.ToList()

            'valores e percent para cada momento
            cicloEAnos.Valores.AddRange(GetValoresDosAnos(_momentos, anos, "Nº de alunos ", ""))
            resultado.Add(cicloEAnos)
        Next


        ' Replaces the per-level percentages with shares within each moment. For example, if cycle
        ' A has 6 students and cycle B has 4 in the first moment, they become 60 and 40.
        SetDadosGraficoPorMomento(resultado)

        Return resultado
    End Function

    ''' <summary>
    ''' Like GetDistribuicaoCiclo, but with one row per school year of every level, in the order the
    ''' levels are listed.
    ''' </summary>
    Private Function GetDistribuicaoAnos() As List(Of DadosT)
        Dim resultado As New List(Of DadosT)

        For Each ano In GetNiveisEAnos.Values.SelectMany(Function(x) x)
            Dim dadosAno = New DadosT With {.Id = ano.PK_NomeAnoEscolar, .Descricao = FormataNomeAno(ano)}

            'valores e percent para cada momento
            dadosAno.Valores.AddRange(GetValoresDosAnos(_momentos, {ano.PK_NomeAnoEscolar}.ToList, "Nº de alunos ", ""))
            resultado.Add(dadosAno)
        Next

        ' The percentages end up as each year's share of all years for the same moment.
        SetDadosGraficoPorMomento(resultado)

        Return resultado
    End Function

    ''' <summary>
    ''' Per school year, one value per class holding its distinct students with measures. The
    ''' percentages use the moment's overall total, so the classes of all years add up to at most
    ''' 100.
    ''' </summary>
    Private Function GetDistribuicaoAnosTurmas(source As List(Of AlunoTurmaMedidas), total As Integer) As List(Of DadosT)
        Dim resultado As New List(Of DadosT)

        For Each ano In GetNiveisEAnos().Values.SelectMany(Function(x) x)
            Dim anoID = ano.PK_NomeAnoEscolar

            ' Years are matched by the class's year (DadosTurma.IdAno) here, while the cycle and
            ' year counts use TurmaAluno.IdAnoAluno.
            Dim alunosNoAno = source.Where(Function(x) x.TurmaAluno.DadosTurma.IdAno = anoID)
            Dim dadosAno = New DadosT With {.Id = ano.PK_NomeAnoEscolar, .Descricao = FormataNomeAno(ano)}
            For Each alunosDaTurma In alunosNoAno.GroupBy(Function(x) x.TurmaAluno.DadosTurma.IdTurma)
                Dim turma = alunosDaTurma.First.TurmaAluno.DadosTurma
                Dim totInt As Integer = CountAlunosDistinct(alunosDaTurma)
                dadosAno.Valores.Add(New HelperValores() With {.Descricao = turma.NomeTurmaComAno, .DescricaoGrafico = "", .Total = totInt, .Percentagem = Percent(totInt, total)})
            Next
            ' Years with no class that has students are left out, so they get no row and no chart
            ' bars.
            If dadosAno.Valores.Any Then resultado.Add(dadosAno)

        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Counts each student once under one category: the highest category among the measures of the
    ''' latest moment, at or before ordemMomento, in which the student has any measure.
    ''' </summary>
    Private Function GetDistribuicaoTipoMedidas(source As List(Of AlunoTurmaMedidas), total As Integer, ordemMomento As Integer) As List(Of DadosT)
        Dim totaisPorCategoria As New Dictionary(Of Integer, Integer)

        For Each aluno In source

            ' Walks back from the current moment down to 0, so measures with no assigned moment
            ' are the last resort.
            For index As Integer = ordemMomento To 0 Step -1
                ' The loop index is copied so the FindAll lambda captures a plain local instead of
                ' the loop control variable.
                Dim ordem = index

                Dim medidasNoMomento = aluno.Medidas.FindAll(Function(x) x.MomentoAvaliacao = ordem)
                If medidasNoMomento.Any Then
                    Dim maxCategoria = medidasNoMomento.Max(Function(m) m.IdCategoria)
                    If Not totaisPorCategoria.ContainsKey(maxCategoria) Then totaisPorCategoria(maxCategoria) = 0

                    totaisPorCategoria(maxCategoria) += 1

                    ' Stops at the most recent moment with measures. For example, with category 2
                    ' in moment 1 and category 1 in moment 2, the student counts as 1 at moment 2
                    ' and as 2 at moment 1.
                    Exit For
                End If
            Next


        Next

        Dim resultado As New List(Of DadosT)
        ' Every category from GetAll gets a row, with 0 where no student was counted. Counted ids
        ' that are not in GetAll do not appear.
        For Each cat In DL54_Medida_Categoria.GetAll
            Dim id = cat.Id
            Dim totCategoria As Integer = totaisPorCategoria.Try(id, 0)

            Dim dadosCategoria = New DadosT With {.Id = id, .Descricao = cat.Descricao}
            dadosCategoria.Valores.Add(New HelperValores() With {.Descricao = cat.Descricao, .Total = totCategoria, .Percentagem = Percent(totCategoria, total)})

            resultado.Add(dadosCategoria)
        Next

        Return resultado
    End Function

#End Region

#Region "Grafico e Tabela"

    ''' <summary>
    ''' Groups the values of all rows by Descricao, which includes the moment's short name. Each
    ''' value's Percentagem becomes its share of that group's total, so for each moment the rows add
    ''' up to about 100, apart from rounding.
    ''' </summary>
    Private Sub SetDadosGraficoPorMomento(res As List(Of DadosT))
        'fazer percentagens grafico por momento (sum dos momentos dá 100)
        Dim valoresPorMomento = res.SelectMany(Function(x) x.Valores).GroupBy(Function(x) x.Descricao)
        For Each grp In valoresPorMomento
            Dim total = grp.Sum(Function(x) x.Total)
            For Each val As HelperValores In grp
                val.Percentagem = Percent(val.Total, total)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The table header comes from the first row's value descriptions, and only the first three
    ''' values of each row get a column. The chart puts each value in its own series unless
    ''' descricaoItemAsSerie is set.
    ''' </summary>
    Private Function ToReportTableAndChart(titulo As String, col1HeaderText As String, dados As List(Of DadosT), tipoGrafico As Subreport_Grafico.ETipoGrafico, Optional descricaoItemAsSerie As Boolean = False, Optional tituloGrafico As String = "%", Optional graficoHeight As Double? = Nothing, Optional numericScaleMax As Double = 100.0, Optional numericScaleStep As Double? = Nothing) As Relatorios.Alunos.EB209j.Dados

        Dim report As New Relatorios.Alunos.EB209j.Dados

        Dim dadosReport = GetDadosReport(dados, descricaoItemAsSerie)
        ' When dados is empty there is no first row, and BuildTabela returns Nothing for the
        ' table.
        report.Tabela = BuildTabela(titulo, col1HeaderText, dados.FirstOrDefault, dadosReport.Item1)
        report.Grafico = BuildGrafico(tituloGrafico, tipoGrafico, dadosReport.Item2, graficoHeight, numericScaleMax, numericScaleStep)

        Return report

    End Function

    ''' <summary>
    ''' Uses each row's description as the series name, then splits the points by series so each row
    ''' gets its own chart.
    ''' </summary>
    Private Function ToReportTableAndChartsByMomento(titulo As String, col1HeaderText As String, dados As List(Of DadosT), tipoGrafico As Subreport_Grafico.ETipoGrafico) As Tuple(Of Relatorios.Alunos.EB209j.Dados, List(Of Subreport_Grafico.Grafico))

        Dim report As New Relatorios.Alunos.EB209j.Dados

        Dim dadosReport = GetDadosReport(dados, True)
        report.Tabela = BuildTabela(titulo, col1HeaderText, dados.FirstOrDefault, dadosReport.Item1)

        Dim grafs As New List(Of Subreport_Grafico.Grafico)
        For Each grpbyMomento In dadosReport.Item2.GroupBy(Function(x) x.SerieName)
            grafs.Add(BuildGrafico(grpbyMomento.Key & " (%)", tipoGrafico, grpbyMomento.ToList, Nothing))
        Next

        Return Tuple.Create(report, grafs)

    End Function

    ''' <summary>
    ''' Makes one chart per dictionary entry, in the dictionary's enumeration order. The period's
    ''' short name is appended to the title.
    ''' </summary>
    Private Function ToReportCharts(titulo As String, tipoGrafico As Subreport_Grafico.ETipoGrafico, dados As Dictionary(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo, List(Of DadosT)), height? As Double, Optional numericScaleMax As Double = 100.0) As List(Of Subreport_Grafico.Grafico)

        Dim result As New List(Of Subreport_Grafico.Grafico)
        For Each kvp In dados
            result.Add(ToReportChart(titulo & kvp.Key.DesignacaoCurta, tipoGrafico, kvp.Value, height, numericScaleMax).Grafico)
        Next

        Return result
    End Function

    Private Function ToReportChart(titulo As String, tipoGrafico As Subreport_Grafico.ETipoGrafico, dados As List(Of DadosT), height? As Double, Optional numericScaleMax As Double = 100.0) As Relatorios.Alunos.EB209j.Dados

        Dim report As New Relatorios.Alunos.EB209j.Dados
        Dim dadosReport = GetDadosReport(dados, False)
        report.Grafico = BuildGrafico(titulo, tipoGrafico, dadosReport.Item2, height, numericScaleMax, Nothing)

        Return report

    End Function


    ''' <summary>
    ''' Turns rows into table lines holding the Total of the first three values, and into chart
    ''' points whose value is Percentagem.
    ''' </summary>
    Private Function GetDadosReport(dados As List(Of DadosT), Optional descricaoItemAsSerie As Boolean = False) As Tuple(Of List(Of Subreport_TabelaGrafico.Tabela.Linha), List(Of Subreport_Grafico.Grafico.DadosGrafico))


        Dim linhas As New List(Of Subreport_TabelaGrafico.Tabela.Linha)
        Dim pontosGrafico As New List(Of Subreport_Grafico.Grafico.DadosGrafico)

        For Each d In dados
            'tabela
            Dim lin = New Subreport_TabelaGrafico.Tabela.Linha With {.ValorCol1 = d.Descricao}
            lin.ValorCol2 = GetCellValueByIndex(d.Valores, 0)
            lin.ValorCol3 = GetCellValueByIndex(d.Valores, 1)
            lin.ValorCol4 = GetCellValueByIndex(d.Valores, 2)
            linhas.Add(lin)

            'grafico
            Dim pts As New List(Of Subreport_Grafico.Grafico.DadosGrafico)
            ' Here the row is the series and each value is a category on the axis. In the other
            ' branch these two are swapped.
            If descricaoItemAsSerie Then
                pts = d.Valores.Select(Function(z) New Subreport_Grafico.Grafico.DadosGrafico() With {.SerieName = d.Descricao, .FieldName = z.GetDescricaoParaGrafico, .TotalField = z.Percentagem}).ToList
            Else
                pts = d.Valores.Select(Function(z) New Subreport_Grafico.Grafico.DadosGrafico() With {.SerieName = z.GetDescricaoParaGrafico, .FieldName = d.Descricao, .TotalField = z.Percentagem}).ToList
            End If

            pontosGrafico.AddRange(pts)

        Next

        Return Tuple.Create(linhas, pontosGrafico)

    End Function

#End Region

#Region "Builder Report infra"

    Private Function GetColumnHeaderByIndex(dados As List(Of HelperValores), index As Integer) As Subreport_TabelaGrafico.Tabela.Coluna
        ' Indexes past the end give an empty column marked as not visible, so rows with fewer than
        ' three values still fit the four-column table.
        If dados.Count = 0 OrElse dados.Count - 1 < index Then Return New Subreport_TabelaGrafico.Tabela.Coluna("", False)
        Return New Subreport_TabelaGrafico.Tabela.Coluna(dados(index).Descricao, True)
    End Function

    Private Function GetCellValueByIndex(dados As List(Of HelperValores), index As Integer) As String
        If dados.Count = 0 OrElse dados.Count - 1 < index Then Return String.Empty
        Return dados(index).Total.ToString
    End Function

    Private Function BuildTabela(titulo As String, col1HeaderText As String, dadosHeader As DadosT, linhas As List(Of Subreport_TabelaGrafico.Tabela.Linha)) As Subreport_TabelaGrafico.Tabela

        ' Callers pass FirstOrDefault, so an empty distribution yields no table instead of an
        ' empty one.
        If dadosHeader Is Nothing Then
            Return Nothing
        End If

        Dim tabela As New Subreport_TabelaGrafico.Tabela With {
            .Titulo = titulo,
            .Cabecalho = New Subreport_TabelaGrafico.Tabela.InfoCabecalho With {
                .Col1 = New Subreport_TabelaGrafico.Tabela.Coluna(col1HeaderText, True),
                .Col2 = GetColumnHeaderByIndex(dadosHeader.Valores, 0),
                .Col3 = GetColumnHeaderByIndex(dadosHeader.Valores, 1),
                .Col4 = GetColumnHeaderByIndex(dadosHeader.Valores, 2)
                }
            }

        tabela.LinhasDaTabela = linhas

        Return tabela
    End Function

    Private Function BuildGrafico(titulo As String, tipo As Subreport_Grafico.ETipoGrafico, dados As List(Of Subreport_Grafico.Grafico.DadosGrafico), height As Double?, Optional numericScaleMax As Double = 100.0, Optional numericScaleStep As Double? = Nothing) As Subreport_Grafico.Grafico

        Dim grafico As New Subreport_Grafico.Grafico() With {
                .Dados = dados,
                .TipoGrafico = tipo,
                .Titulo = titulo,
                .PosicaoLegenda = CType(10, GraphItemPosition)
                }

        If height IsNot Nothing Then
            grafico.Height = New Unit(height.Value)
        End If

        ' Always set, so the axis tops out at 100 for percentages unless a caller passes another
        ' maximum, such as 5 or 20 for grades.
        grafico.NumericalScaleMax = numericScaleMax

        If numericScaleStep IsNot Nothing Then
            grafico.NumericalScaleLabelStep = numericScaleStep
        End If

        Return grafico

    End Function

#End Region

#Region "Estaticas auxiliares"

    ''' <summary>
    ''' Gives a percentage rounded to one decimal, or 0 when the divisor is 0, so empty groups give
    ''' 0 instead of NaN or infinity.
    ''' </summary>
    Private Shared Function Percent(dividendo As Double, divisor As Double) As Double
        If divisor = 0 Then Return 0
        ' Rounding goes away from zero, so Percent(1, 16) gives 6.3 and not 6.2. Percent(1, 3)
        ' gives 33.3.
        Return Math.Round(dividendo / divisor * 100, 1, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The total is the number of distinct students in the given years with measures in any moment.
    ''' Each moment's percentage is its cumulative count over that total, and both callers later
    ''' replace these percentages.
    ''' </summary>
    Private Function GetValoresDosAnos(momentos As List(Of MomentoComDW), idsAnos As List(Of Integer), Optional descricaoPrefix As String = "Nº de alunos ", Optional descricaoGraficoPrefix As String = "") As List(Of HelperValores)
        Dim valores As New List(Of HelperValores)

        Dim alunosNoAno = _dados.Where(Function(x) idsAnos.Contains(x.TurmaAluno.IdAnoAluno)).ToList
        Dim total As Integer = CountAlunosDistinct(alunosNoAno)

        For Each momento In momentos
            valores.Add(GetValoresByMomento(alunosNoAno, total, momento, descricaoPrefix, descricaoGraficoPrefix))
        Next

        Return valores

    End Function

    Private Function GetValoresByMomento(source As List(Of AlunoTurmaMedidas), total As Integer, momento As MomentoComDW, Optional descricaoPrefix As String = "Nº de alunos ", Optional descricaoGraficoPrefix As String = "") As HelperValores
        Dim maxMomento = momento.Ordem

        ' This is the same cumulative rule as in GetDistribuicoes: any measure with order up to
        ' the moment, including order 0.
        Dim alunosMomento = source.Where(Function(x) x.Medidas.Any(Function(z) z.MomentoAvaliacao <= maxMomento)).ToList

        Dim perc As Double
        Dim totalInt As Integer = CountAlunosDistinct(alunosMomento)
        perc = Percent(totalInt, total)

        Return New HelperValores() With {
            .Descricao = descricaoPrefix & momento.Momento.DesignacaoCurta,
            .DescricaoGrafico = descricaoGraficoPrefix & momento.Momento.DesignacaoCurta,
            .Total = totalInt, .Percentagem = perc
            }

    End Function

    ''' <summary>
    ''' Counts distinct student ids, so duplicate entries for the same student count once. Nothing
    ''' counts as 0.
    ''' </summary>
    Private Function CountAlunosDistinct(source As IEnumerable(Of AlunoTurmaMedidas)) As Integer
        If source Is Nothing Then Return 0
        Return source.Select(Function(z) z.TurmaAluno.IdAluno).Distinct.Count
    End Function

#End Region

#Region "Estaticas paraDw e para niveis e anos"

    Private Function GetDataWareHouse() As DW.WareHouse

        ' Loads every level from P3 to Y12 plus the professional years, which covers the basic,
        ' secondary and professional sets used for the grade statistics.
        Dim lvl As DW.LevelEnum() = DW.LevelEnum.GetLevelsBetween(DW.LevelEnum.P3, DW.LevelEnum.Y12).Concat(DW.LevelEnum.AnosProfissional).ToArray()

        Dim loader As New DataWareHouseLoader(_anoLetivo, _azores, _nifEscola, lvl)
        Return loader.GetWareHouse(True, False, False, False, False, False, False, False, False)

    End Function

    Private Shared Function FormataNomeAno(ano As DALDTOs.DTONomeAnoEscolar) As String
        If ano.FK_NivelEnsino = NivelEnsino.Profissional Then
            Return "Prof - " & ano.Designacao
        End If
        Return NomeAnoEscolarService.FormataNomeAnoAbreviadoTurma(ano.NomeAbreviadoParaTurma)
    End Function

    ''' <summary>
    ''' Profissional is in the list but never gets an entry, so the cycle, year and class
    ''' distributions contain only the other five levels.
    ''' </summary>
    Private Shared Function GetNiveisEAnos() As Dictionary(Of NivelEnsino, List(Of DALDTOs.DTONomeAnoEscolar))
        Dim anosPorNivel As New Dictionary(Of NivelEnsino, List(Of DALDTOs.DTONomeAnoEscolar))

        For Each nivel In {NivelEnsino.PreEscolar, NivelEnsino.CicloInicial, NivelEnsino.CicloElementar, NivelEnsino.ProgressaoAprendizagens, NivelEnsino.CicloPleno, NivelEnsino.Profissional}
            If nivel <> NivelEnsino.Profissional Then
                anosPorNivel(nivel) = (New EnsinoBasico.CurriculosServiceNovoLayout).DaListaAnosNivelEnsino(nivel, 0)
            End If
        Next

        Return anosPorNivel

    End Function

    ''' <summary>
    ''' Turns the periods into dated windows. The first period in start order opens on 1 September
    ''' of its start year. Each later one opens at the previous period's end, and the last one
    ''' closes on 31 August of its end year. Periods with no warehouse period are skipped.
    ''' </summary>
    Private Function GetMomentosDw(momentos As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo)) As List(Of MomentoComDW)
        Dim res As New List(Of MomentoComDW)
        ' Sorting by start date fixes both the chaining of windows and the Ordem values.
        Dim lstOrd = momentos.OrderBy(Function(x) x.Inicio).ToList
        For i As Integer = 0 To lstOrd.Count - 1
            Dim momento = lstOrd(i)
            Dim periodoDW = GetDWPeriodo(momento)

            If periodoDW Is Nothing Then
                Continue For
            End If

            Dim di = momento.Inicio
            Dim df = momento.Fim

            ' The checks use the position in the full sorted list. If the first period is skipped,
            ' the next one still starts at the skipped period's end and not on 1 September.
            If i = 0 Then
                di = New DateTime(momento.Inicio.Year, 9, 1)
            Else
                ' Example: with periods ending mid-December and late March, the second window runs
                ' from mid-December to late March and the third from late March to 31 August.
                di = lstOrd(i - 1).Fim
            End If

            ' If the last sorted period is skipped, no kept window is stretched to 31 August.
            If i = lstOrd.Count - 1 Then
                df = New DateTime(momento.Fim.Year, 8, 31)
            End If

            ' Ordem is the position plus one, so skipped periods leave gaps in the numbering. No
            ' moment gets 0.
            res.Add(New MomentoComDW With {.Momento = momento, .MomentoDW = periodoDW.Value, .DataInicio = di, .DataFim = df, .Ordem = i + 1})
        Next

        Return res

    End Function

    ''' <summary>
    ''' Links a school period to its warehouse period, its widened date window and its 1-based
    ''' position in the sorted list of periods.
    ''' </summary>
    Private Class MomentoComDW
        Public Property Momento As InovarDal.IdentOrmModel.OrganizacaoPeriodo
        Public Property MomentoDW As DW.PeriodsEnum
        Public Property DataInicio As Date
        Public Property DataFim As Date
        Public Property Ordem As Integer
    End Class

    ''' <summary>
    ''' Only the three classic periods have a warehouse period. Any other type returns Nothing and
    ''' is dropped by GetMomentosDw.
    ''' </summary>
    Private Function GetDWPeriodo(mom As InovarDal.IdentOrmModel.OrganizacaoPeriodo) As DW.PeriodsEnum?
        Select Case mom.PeriodoClassico
            Case InovarDal.IdentOrmModel.OrganizacaoPeriodo.TipoPeriodo.Periodo1
                Return DW.PeriodsEnum.Period1
            Case InovarDal.IdentOrmModel.OrganizacaoPeriodo.TipoPeriodo.Periodo2
                Return DW.PeriodsEnum.Period2
            Case InovarDal.IdentOrmModel.OrganizacaoPeriodo.TipoPeriodo.Periodo3
                Return DW.PeriodsEnum.Period3
        End Select

        Return Nothing

    End Function

#End Region

#Region "Modelo para o Graficos/tabela"

    ''' <summary>
    ''' One table row or chart group. Valores are the columns in order, so their position decides
    ''' which table column and chart series each one fills.
    ''' </summary>
    Public Class DadosT
        Public Property Id As Integer
        Public Property Descricao As String
        Public Property Valores As New List(Of HelperValores)

        Public Shared Function OneValue(desc As String, percent As Double) As DadosT
            Dim result As New DadosT With {.Id = 98, .Descricao = desc}
            result.Valores.Add(New HelperValores With {.Descricao = desc, .Total = 0, .Percentagem = percent})
            Return result
        End Function

    End Class

    ''' <summary>
    ''' One cell or chart point. Percentagem also holds a grade for the mean/min/max charts.
    ''' </summary>
    Public Class HelperValores
        Public Property Descricao As String
        Public Property Total As Integer
        Public Property Percentagem As Double
        Public Property DescricaoGrafico As String

        ''' <summary>
        ''' A blank chart description falls back to the table description, so a value can use one
        ''' label for both.
        ''' </summary>
        Public Function GetDescricaoParaGrafico() As String
            If String.IsNullOrWhiteSpace(Me.DescricaoGrafico) Then
                Return Me.Descricao
            Else
                Return Me.DescricaoGrafico
            End If
        End Function

    End Class

    Public Class CicloEAnos
        Public Property Ciclo As String
        Public Property Anos As List(Of Integer)
    End Class

    Public Class ReportDistribuicao
        Public Property PorMomento As TableAndGraph
        Public Property PorCiclo As TableAndGraph
        Public Property PorAno As TableAndGraph
        Public Property PorTurma As TableAndGraph
        Public Property PorTurmaDoAno As TableAndGraph
    End Class

    Public Class TableAndGraph
        Public Property Table As DataTable
        Public Property GraphData As List(Of GraphData)
    End Class

    Public Class GraphData
        Public Property Serie As String
        Public Property Field As String
        Public Property Valor As Decimal
    End Class

#End Region

End Class
