' Reads and saves per-student, per-discipline ratings of how effective the measures have been,
' stored through the Avaliacoes V3 API as a qualitative record (DL54_EficaciaMedidas) paired with
' an observation record (DL54_EficaciaMedidasObs). GetAlunos picks the student source by app and
' by semester organisation, then keeps only students whose measures are all decided for the school
' year. GetAvaliacoesPorDisciplina joins both kinds of API record onto those students for each
' moment and sorts the result, and the DataTable methods flatten it into one column per moment.
' SaveAvaliacoesMedidas writes the same pair of records. The per-class and per-student reads group
' records by the discipline JSON text and match observations through BuildKeyAvalDescritiva.
Imports InovarDal.IdentOrmModel
Imports InovarMais.Avaliacoes
Imports InovarMais.Avaliacoes.V3
Imports InovarMais.Core.Shared
Imports InovarProfissionalDAL
Imports InovarServices
Imports InovarServices.API.Alunos
Imports InovarServices.API.Turmas
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.Profissional
Imports InovarServices.EnsinoBasico
Imports ServiceStack.Text

Public Class DL54_AvaliacaoMedidasService

#Region "Get Data"

    ''' <summary>
    ''' True when any student id that TurmaService returns for the class has its measures decided in
    ''' the given school year; a class with no students gives False.
    ''' </summary>
    Public Shared Function VerificaTurmaTemDL54(anoLetivo As Integer, app As AppItem, idTurma As Integer) As Boolean
        Dim idsAlunos = TurmaService.GetIdsAlunosRegularProfissional(idTurma, app)
        Return DL54_Service.GetIdsAlunosComMedidasDecididas(anoLetivo, idsAlunos).Any
    End Function

    ''' <summary>
    ''' Builds one row per student for regular classes that are not organised in semesters, copying
    ''' the enrolment situation and the proposals for the current and previous classic period.
    ''' </summary>
    Private Shared Function GetAlunosRegular(anoLetivo As Integer, idTurma As Integer, idsOfertaTurno As List(Of Integer),
        discip As DL54_Disciplina, periodoAtual As Integer) As List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim toReturn = New List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim alunos = New EnsinoBasico.TurmaServiceNovoLayout().DaListaDeAlunosComPropostasAvaliacao(idTurma, idsOfertaTurno, discip.Id)

        ' A null or empty source gives an empty list, never Nothing, so GetAlunos can call Any on
        ' the result without a null check.
        If alunos Is Nothing OrElse Not alunos.Any Then Return toReturn

        '-- Defaults
        Dim situacoesMatriculado = New GLOBAL_.UtilService().GetSituacoesMatriculado

        Dim dto As DTOAlunoPropostaAvaliacao
        Dim aluno As DL54_Aluno
        Dim turma As DL54_Turma
        Dim av As DL54_AvaliacaoAlunoDisciplina

        For Each dto In alunos

            av = New DL54_AvaliacaoAlunoDisciplina

            turma = New DL54_Turma(AppItem.Regular, dto.FK_Ano, "", idTurma, "")
            aluno = New DL54_Aluno(dto.FK_Aluno, dto.Nome, dto.Processo)
            aluno.NumeroOrdem = dto.NumeroOrdem
            aluno.IdMatricula = dto.IdMatricula
            aluno.DadosTurma = turma

            av.Aluno = aluno
            av.Disciplina = discip

            ' The enrolment situation and date are the defaults, and the block below replaces both
            ' when the enrolment situation id is 1.
            av.Situacao = dto.SituacaoDaMatricula
            av.DataSituacao = dto.DataSituacaoDaMatricula
            If (dto.FK_SituacaoDaMatricula = 1) Then
                'interromper, colocar situacao e data da tbSitAluno
                av.Situacao = dto.Situacao
                av.DataSituacao = dto.DataSituacao
            End If

            av.IsMatriculado = situacoesMatriculado.Contains(dto.FK_SituacaoDaMatricula)

            ' Maps the classic period to proposal slots. Period 1 has no previous proposal, period
            ' 2 takes period 1 as previous, and period 3 takes period 2. For example, periodoAtual
            ' = 3 gives PropostaAnterior = NotaProposta2Periodo and PropostaAtual =
            ' NotaProposta3Periodo. Any other value leaves both proposals unset.
            If (periodoAtual = 1) Then
                av.PropostaAtual = dto.NotaProposta1Periodo
            ElseIf (periodoAtual = 2) Then
                av.PropostaAnterior = dto.NotaProposta1Periodo
                av.PropostaAtual = dto.NotaProposta2Periodo
            ElseIf (periodoAtual = 3) Then
                av.PropostaAnterior = dto.NotaProposta2Periodo
                av.PropostaAtual = dto.NotaProposta3Periodo
            End If

            toReturn.Add(av)

        Next

        Return toReturn

    End Function

    ''' <summary>
    ''' Semester variant of GetAlunosRegular. Proposals come per moment from the Semestres service,
    ''' and the current and previous proposals are found by moment id instead of fixed period
    ''' numbers.
    ''' </summary>
    Private Shared Function GetAlunosRegularSemestres(anoLetivo As Integer, idTurma As Integer, idsOfertaTurno As List(Of Integer),
        discip As DL54_Disciplina, idMatrizCurricular As Integer, momentos As List(Of OrganizacaoPeriodo), momentoAtual As OrganizacaoPeriodo) _
    As List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim toReturn = New List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim alunos As List(Of Semestres.DTOAlunoPropostaAvaliacao) = Semestres.AvaliacaoPropostasService.GetPropostas(False, idTurma, idsOfertaTurno, idMatrizCurricular, momentos, "", "")

        If alunos Is Nothing OrElse Not alunos.Any Then Return toReturn

        '-- Defaults
        Dim situacoesMatriculado = New GLOBAL_.UtilService().GetSituacoesMatriculado

        ' The previous moment is the latest-starting moment that is not intercalary, has a nonzero
        ' classic period and starts before the current one. For example, with moments starting on
        ' days 1 (classic), 60 (intercalary) and 120 (classic), a current moment at day 120 picks
        ' the day-1 moment. If none qualifies the result is Nothing and no previous proposal is
        ' set. momentoAtual must not be Nothing, since its Inicio is read here.
        Dim momentoAnt = momentos.OrderByDescending(Function(x) x.Inicio) _
                                 .FirstOrDefault(Function(x) Not x.Intercalar AndAlso x.PeriodoClassico <> 0 AndAlso x.Inicio < momentoAtual.Inicio)

        Dim aluno As DL54_Aluno
        Dim turma As DL54_Turma
        Dim av As DL54_AvaliacaoAlunoDisciplina

        For Each dto In alunos

            av = New DL54_AvaliacaoAlunoDisciplina

            turma = New DL54_Turma(AppItem.Regular, dto.FK_Ano, "", idTurma, "")
            aluno = New DL54_Aluno(dto.FK_Aluno, dto.Nome, dto.Processo)
            aluno.NumeroOrdem = dto.NumeroOrdem
            aluno.IdMatricula = dto.IdMatricula
            aluno.DadosTurma = turma

            av.Aluno = aluno
            av.Disciplina = discip

            av.Situacao = dto.SituacaoDaMatricula
            av.DataSituacao = dto.DataSituacaoDaMatricula
            If (dto.FK_SituacaoDaMatricula = 1) Then
                'interromper, colocar situacao e data da tbSitAluno
                av.Situacao = dto.Situacao
                av.DataSituacao = dto.DataSituacao
            End If

            av.IsMatriculado = situacoesMatriculado.Contains(dto.FK_SituacaoDaMatricula)

            ' A student with no proposal for the current moment keeps PropostaAtual at its
            ' default.
            Dim prop = dto.Avaliacoes.Find(Function(a) a.Periodo.Id = momentoAtual.Id)
            If (prop IsNot Nothing) Then
                av.PropostaAtual = prop.NotaProposta
            End If

            If (momentoAnt IsNot Nothing) Then
                Dim propAnt = dto.Avaliacoes.Find(Function(a) a.Periodo.Id = momentoAnt.Id)
                If (propAnt IsNot Nothing) Then
                    av.PropostaAnterior = propAnt.NotaProposta
                End If
            End If

            toReturn.Add(av)

        Next

        Return toReturn

    End Function

    ''' <summary>
    ''' Professional variant. No proposals are read, the situation is copied without the id-1
    ''' override, and every student is marked as enrolled.
    ''' </summary>
    Private Shared Function GetAlunosProfissional(anoLetivo As Integer, idTurma As Integer, idMatrizCurricular As Integer,
        idsOfertaTurno As List(Of Integer), discip As DL54_Disciplina) As List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim toReturn = New List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim alunos = ProfissionalProfessoresService.DaListaAlunosTurmaDisciplina(idTurma, idMatrizCurricular, idsOfertaTurno)

        If alunos Is Nothing OrElse Not alunos.Any Then Return toReturn

        Dim dto As DTOAlunosDaDisciplinaDoProfessor
        Dim aluno As DL54_Aluno
        Dim turma As DL54_Turma
        Dim adc As DL54_AvaliacaoAlunoDisciplina

        For Each dto In alunos

            adc = New DL54_AvaliacaoAlunoDisciplina

            turma = New DL54_Turma(AppItem.Regular, dto.FK_Ano, "", idTurma, "")
            aluno = New DL54_Aluno(dto.FK_Aluno, dto.NomeAluno, dto.Processo)
            aluno.NumeroOrdem = dto.NumOrdem
            aluno.IdMatricula = dto.IDMatricula
            aluno.DadosTurma = turma

            adc.Aluno = aluno
            adc.Disciplina = discip

            adc.Situacao = dto.Situacao
            adc.IsMatriculado = True

            toReturn.Add(adc)

        Next

        Return toReturn

    End Function

    ''' <summary>
    ''' Chooses the student source by app and isSemestres, then drops every student whose measures
    ''' are not all decided for anoLetivo. For regular classes outside semesters,
    ''' momentoAtual.PeriodoClassico selects the proposal slots.
    ''' </summary>
    Private Shared Function GetAlunos(app As AppItem, anoLetivo As Integer, idTurma As Integer, idsOfertaTurno As List(Of Integer),
        discip As DL54_Disciplina, idMatrizCurricular As Integer, momentos As List(Of OrganizacaoPeriodo), momentoAtual As OrganizacaoPeriodo,
        isSemestres As Boolean) _
    As List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim avals As List(Of DL54_AvaliacaoAlunoDisciplina) = New List(Of DL54_AvaliacaoAlunoDisciplina)

        If (app = AppItem.Regular) Then
            If isSemestres Then
                avals = GetAlunosRegularSemestres(anoLetivo, idTurma, idsOfertaTurno, discip, idMatrizCurricular, momentos, momentoAtual)
            Else
                avals = GetAlunosRegular(anoLetivo, idTurma, idsOfertaTurno, discip, momentoAtual.PeriodoClassico)
            End If
        Else
            avals = GetAlunosProfissional(anoLetivo, idTurma, idMatrizCurricular, idsOfertaTurno, discip)
        End If

        ' The decided-measures lookup runs only when there are students to check.
        If (avals.Any) Then

            'saca os alunos com todas as decisões medidas tomadas
            Dim idsAlunosComMedidasDecididas = DL54_Service.GetIdsAlunosComMedidasDecididas(anoLetivo,
                                                                                            avals.Select(Function(x) x.Aluno.Id).Distinct.ToList)

            ' No student qualifies, so an empty list is returned at once.
            If (Not idsAlunosComMedidasDecididas.Any) Then
                Return New List(Of DL54_AvaliacaoAlunoDisciplina)
            End If

            ' The filter works by student id, so all rows of one student are kept or dropped
            ' together.
            avals = avals.FindAll(Function(x) idsAlunosComMedidasDecididas.Contains(x.Aluno.Id))

        End If

        Return avals

    End Function

    ''' <summary>
    ''' Loads the filtered students, then gives each one a DL54_AvaliacaoMedidasMomento for every
    ''' moment in momentos, filled from the qualitative and observation records when they exist. A
    ''' student with nothing stored still gets one empty entry per moment, so each Avaliacoes list
    ''' grows by the number of moments. The rows are finally ordered by the shared student sort.
    ''' </summary>
    Public Shared Function GetAvaliacoesPorDisciplina(app As AppItem, anoLetivo As Integer, idTurma As Integer, idDisciplina As Integer,
        idsOfertaTurno As List(Of Integer), idGrupoOpcao As Integer, idTipoDisciplina As Integer, idMatrizCurricular As Integer,
        momentos As List(Of OrganizacaoPeriodo), momentoAtual As OrganizacaoPeriodo, isSemestres As Boolean) As List(Of DL54_AvaliacaoAlunoDisciplina)

        Dim disciplina = New DL54_Disciplina(idDisciplina, idGrupoOpcao, idTipoDisciplina)
        Dim avals As List(Of DL54_AvaliacaoAlunoDisciplina) = GetAlunos(app, anoLetivo, idTurma, idsOfertaTurno, disciplina,
                                                                        idMatrizCurricular, momentos, momentoAtual, isSemestres)

        Dim toReturn As New List(Of DL54_AvaliacaoAlunoDisciplina)

        ' The discipline DTO serialised to JSON is the discipline filter for both API reads.
        ' SaveAvaliacoesMedidas serialises the same DTO type, so the stored and queried text line
        ' up.
        Dim dtoDisciplina = New Semestres.DTODisciplina(idDisciplina, idGrupoOpcao, idTipoDisciplina)

        '-- GET das AVALIAÇÕES qualitativas
        Dim api = New InovarMais.Avaliacoes.V3.API("", app)

        ' A deferred LINQ query over avals that is passed to both API calls.
        Dim alunosIDs = avals.Select(Function(x) x.Aluno.Id.ToString) '-- aux

        Dim avalsQualit As List(Of Avaliacao) = api.ListarAvaliacoesDosAlunosDisciplinaAtividadesMomentos(idTurma, alunosIDs,
                                                                                                          momentos.Select(Function(x) x.Id.ToString),
                                                                                                          dtoDisciplina.ToJson,
                                                                                                          {TiposDeAvaliacaoAPI.DL54_EficaciaMedidas.ToString}).ToList

        ' The key is "alunoId#momentoId". Looking up a missing key gives an empty sequence, so
        ' FirstOrDefault below returns Nothing instead of failing.
        Dim avalsByAlunoIDAndMomentoID = avalsQualit.ToLookup(Function(x) x.Aluno + "#" + x.Momento)

        Dim avalsDescrit = api.GetAvaliacoesDescritivasTurma(idTurma, alunosIDs,
                                                             momentos.Select(Function(x) x.Id.ToString),
                                                             dtoDisciplina.ToJson,
                                                             {TiposDeAvaliacaoAPI.DL54_EficaciaMedidasObs.ToString}).ToList

        Dim descritByAlunoIDAndMomentoID = avalsDescrit.ToLookup(Function(x) x.Aluno + "#" + x.Momento)

        For Each ad In avals

            ' Every row shares the one DL54_Disciplina built above, so this sets the same instance
            ' each time.
            ad.Disciplina.IdTipo = idTipoDisciplina

            Dim idMatricula = ad.Aluno.IdMatricula

            For Each mom In momentos

                Dim momentoID = mom.Id.ToString

                Dim avs = avalsByAlunoIDAndMomentoID(ad.Aluno.Id.ToString & "#" & momentoID)
                ' Takes the first record for this student and moment whose enrolment is blank or
                ' equal to the row's enrolment. For example, for student 42 with enrolment 7,
                ' records tagged "7" or "" are accepted, while one tagged "8" is ignored.
                Dim av = avs.FirstOrDefault(Function(x) String.IsNullOrWhiteSpace(x.Matricula) OrElse x.Matricula = idMatricula.ToString)

                Dim avDC As New DL54_AvaliacaoMedidasMomento
                If av IsNot Nothing Then
                    ' NotaValor holds the stored rating id as text. It is converted with 0 as the
                    ' fallback argument and mapped back through FromID.
                    avDC.EficaciaMedidas = DL54_AvaliacaoMedidas.FromID(EnsinoBasico.UtilService.CInteger(av.NotaValor, 0))
                End If

                Dim descrits = descritByAlunoIDAndMomentoID(ad.Aluno.Id.ToString & "#" & momentoID)
                ' Observations use the same enrolment rule as the qualitative record.
                Dim avDescrit = descrits.FirstOrDefault(Function(x) String.IsNullOrWhiteSpace(x.Matricula) OrElse x.Matricula = idMatricula.ToString)

                If avDescrit IsNot Nothing Then
                    avDC.Obs = avDescrit.Descricao
                End If

                ' The moment id is stored as a string, the form AvalsToDataTable compares against.
                avDC.MomentoAvaliacao = mom.Id.ToString

                ad.Avaliacoes.Add(avDC)

            Next

            toReturn.Add(ad)

        Next

        ' The sequence is ordered by name, order number and process-number selectors for the
        ' teacher-class level. The variable, not toReturn, is what gets returned afterwards.
        Dim sorted As IEnumerable(Of DL54_AvaliacaoAlunoDisciplina) = toReturn.AsEnumerable
        AlunosService.SetStudentsSorted(Of DL54_AvaliacaoAlunoDisciplina)(sorted,
                                                                          Function(x) x.Aluno.Nome,
                                                                          Function(x) x.Aluno.NumeroOrdem,
                                                                          Function(x) x.Aluno.Processo,
                                                                          app, AppNivel.ProfessorTurma)

        Return sorted.ToList

    End Function

    ''' <summary>
    ''' Empty or Nothing input is valid and makes no API call. The discipline of the first item is
    ''' used for every item. Each item with a rating produces one qualitative record and one
    ''' observation record, and items without a rating produce neither. Both lists are sent even
    ''' when empty, and the result is valid without looking at what the API returns.
    ''' </summary>
    Public Shared Function SaveAvaliacoesMedidas(app As AppItem, anoLetivo As Integer, toSave As List(Of DL54_AvaliacaoAlunoDisciplinaMomento),
                                                ByVal user As String, ByVal ip As String) As ValidationResult

        If toSave Is Nothing OrElse Not toSave.Any Then
            Return ValidationResult.ValidResult
        End If

        'tem de estar em observações e medidas
        Dim discip = toSave.FirstOrDefault.Disciplina
        If discip Is Nothing Then Return ValidationResult.NotValidResult("Não foi possível gravar as avaliações")

        Dim dto = New Semestres.DTODisciplina(discip.Id, discip.IdGrupo, discip.IdTipo)
        If (dto Is Nothing) Then Return ValidationResult.NotValidResult("Não foi possível gravar as avaliações")
        ' Same JSON form that GetAvaliacoesPorDisciplina uses as its filter, so saved records can
        ' be read back by discipline.
        Dim disciplina = dto.ToJson

        '-- Set API
        Dim api = New InovarMais.Avaliacoes.V3.API(EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 255), app)

        '-- save qualitativas
        Dim avalsToSave As List(Of Avaliacao) = New List(Of Avaliacao)

        '-- save obs
        Dim avalsDescritToSave As New List(Of AvaliacaoDescritiva)

        For Each dc In toSave

            Dim idAluno = dc.Aluno.Id.ToString
            Dim av As DL54_AvaliacaoMedidasMomento = dc.Avaliacao

            ' Without EficaciaMedidas the item is skipped whole, so any observation it carries is
            ' not saved either.
            If av IsNot Nothing AndAlso av.EficaciaMedidas IsNot Nothing Then

                Dim a = New Avaliacao
                a.Actividade = TiposDeAvaliacaoAPI.DL54_EficaciaMedidas.ToString
                a.Aluno = idAluno
                a.Ano = dc.Aluno.DadosTurma.IdAno
                a.AnoLectivo = anoLetivo
                a.AplicacaoOrigem = app
                a.Data = Date.Now
                a.Disciplina = disciplina '-- JSON
                a.Escola = 1
                a.Momento = av.MomentoAvaliacao
                ' Both value and description hold the rating id, and the readers parse NotaValor
                ' back through FromID.
                a.NotaValor = av.EficaciaMedidas.Id.ToString
                a.NotaDescricao = av.EficaciaMedidas.Id.ToString
                a.Professor = av.IdProfessor.ToString
                a.Turma = dc.Aluno.DadosTurma.IdTurma.ToString
                ' The enrolment is written so the readers' enrolment filter can tell one enrolment
                ' of a student from another.
                a.Matricula = dc.Aluno.IdMatricula.ToString

                avalsToSave.Add(a)

                '-- save Obs
                If Not DL54_AvaliacaoMedidas.IsAvaliacao(av.EficaciaMedidas.Id) Then av.Obs = ""

                Dim desc = New AvaliacaoDescritiva
                desc.Actividade = TiposDeAvaliacaoAPI.DL54_EficaciaMedidasObs.ToString
                desc.Aluno = idAluno
                desc.Ano = dc.Aluno.DadosTurma.IdAno
                desc.AnoLectivo = anoLetivo
                desc.AplicacaoOrigem = app
                desc.Data = Date.Now
                desc.Disciplina = disciplina
                desc.Escola = 1
                desc.Momento = av.MomentoAvaliacao
                desc.Descricao = av.Obs
                desc.Professor = av.IdProfessor.ToString
                desc.Turma = dc.Aluno.DadosTurma.IdTurma.ToString
                desc.Matricula = dc.Aluno.IdMatricula.ToString

                avalsDescritToSave.Add(desc)

            End If

        Next

        ' Qualitative records are written first, then the observation records.
        api.GravarAvaliacoes(avalsToSave)
        api.GravarAvaliacoesDescritivas(avalsDescritToSave, False, True)

        Return ValidationResult.ValidResult

    End Function

    ''' <summary>
    ''' The discipline source depends on the app. excluirDisciplinasTecnologicas is used only
    ''' outside the regular app.
    ''' </summary>
    Public Shared Function GetDisciplinasParaAvaliar(app As AppItem, idTurma As Integer,
                                                     excluirDisciplinasTecnologicas As Boolean) As List(Of InstrumentosDeAvaliacao.OfertasDaTurma)

        If app = AppItem.Regular Then
            Return InstrumentosDeAvaliacao.DaDisciplinasDaTurmas(idTurma, AppItem.Regular)
        Else
            Return InstrumentosDeAvaliacao.DaDisciplinasDaTurmasAlunos(idTurma, excluirDisciplinasTecnologicas)
        End If

    End Function

    ''' <summary>
    ''' Regular classes look up offer ids by teacher, class and discipline. Otherwise only the
    ''' teacher and the curricular matrix are used.
    ''' </summary>
    Public Shared Function GetIdsOfertaTurnoProfessor(app As AppItem, idProfessor As Integer,
                                                      idTurma As Integer, idDiscip As Integer, idMatrizCurricular As Integer) _
    As List(Of Integer)

        Dim toReturn As List(Of Integer)

        If app = AppItem.Regular Then
            toReturn = New ProfessorServiceNovoLayout().DaListaPksOfertaTurnoProf(idProfessor, idTurma, idDiscip)
        Else
            toReturn = ProfissionalProfessoresService.DaListaPksOfertaTurnoProf(idProfessor, idMatrizCurricular)
        End If

        Return toReturn

    End Function

    ''' <summary>
    ''' In the regular app the teacher must appear among the teachers of the discipline in the
    ''' class. Otherwise the check goes by the curricular offer, and idTurma and idDiscip are not
    ''' used.
    ''' </summary>
    Public Shared Function IsProfessorDisciplina(app As AppItem, idProfessor As Integer, idTurma As Integer, idDiscip As Integer,
                                                 idOfertaCurricular As Integer) _
    As Boolean

        Dim result As Boolean

        If app = AppItem.Regular Then
            Dim idsProfessores = New ProfessorServiceNovoLayout().DaListaProfessoresNaDisciplinaETurma(idDiscip, idTurma)
            result = idsProfessores.Contains(idProfessor)
        Else
            result = New DAL.ProfessorWebServise().VerificaDisciplinaDoProfessor(idProfessor, idOfertaCurricular)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns one table per offer, in the order of ofertasTurma, each named after the offer's
    ''' discipline. Every table makes its own round of student and API reads.
    ''' </summary>
    Public Shared Function GetAsDataTables(app As AppItem, anoLetivo As Integer, idTurma As Integer, ofertasTurma As List(Of InstrumentosDeAvaliacao.OfertasDaTurma),
        momentos As List(Of OrganizacaoPeriodo), momentoAtual As OrganizacaoPeriodo, isSemestres As Boolean, numProcesso As Boolean) _
    As List(Of DataTable)

        Dim toReturn As List(Of DataTable) = New List(Of DataTable)

        For Each ofe In ofertasTurma

            Dim dt = GetAsDataTable(app, anoLetivo, idTurma, ofe.IDDisciplina, ofe.IDsOfertaTurno.ToList, ofe.IDGrupoOpcaoDisciplinar,
                                    ofe.IdTipo, ofe.IDMatrizCurricular,
                                    momentos, momentoAtual, isSemestres, numProcesso, ofe.Disciplina)

            toReturn.Add(dt)

        Next

        Return toReturn

    End Function

    Public Shared Function GetAsDataTable(app As AppItem, anoLetivo As Integer, idTurma As Integer, idDisciplina As Integer, idsOfertaTurno As List(Of Integer),
        idGrupoOpcao As Integer, idTipoDisciplina As Integer, idMatrizCurricular As Integer, momentos As List(Of OrganizacaoPeriodo),
        momentoAtual As OrganizacaoPeriodo, isSemestres As Boolean, numProcesso As Boolean, tableName As String) _
    As DataTable

        Dim avals = GetAvaliacoesPorDisciplina(app, anoLetivo, idTurma, idDisciplina, idsOfertaTurno, idGrupoOpcao, idTipoDisciplina,
                                               idMatrizCurricular, momentos, momentoAtual, isSemestres)

        Return AvalsToDataTable(avals, momentos, numProcesso, tableName)

    End Function

    ''' <summary>
    ''' Four fixed columns come first, then one column per moment named by Designacao. Designacao
    ''' values must be distinct, because a DataTable rejects duplicate column names.
    ''' </summary>
    Public Shared Function AvalsToDataTable(avals As List(Of DL54_AvaliacaoAlunoDisciplina), momentos As List(Of OrganizacaoPeriodo), numProcesso As Boolean, tableName As String) As DataTable

        Dim dt As New DataTable(tableName)

        dt.Columns.Add("N.º")
        dt.Columns.Add("Nome")

        dt.Columns.Add("Sit.")
        dt.Columns.Add("Data Situação")

        '-- colunas por momento
        For Each mom In momentos
            dt.Columns.Add(mom.Designacao)
        Next

        For Each d In avals

            Dim row = dt.NewRow
            ' The first column holds either the process number or the order number, depending on
            ' numProcesso.
            row(0) = If(numProcesso, d.Aluno.Processo, d.Aluno.NumeroOrdem)
            row(1) = d.Aluno.Nome
            row(2) = d.Situacao
            row(3) = d.DataSituacao


            '-- colunas por momento
            For Each mom In momentos
                Dim momentoID = mom.Id
                ' Only ratings that are set and have an id above 0 fill a cell. A missing rating,
                ' or one whose id is 0 or less, leaves the cell empty.
                Dim avDC = d.Avaliacoes.Find(Function(x) x.MomentoAvaliacao = momentoID.ToString AndAlso
                                                         x.EficaciaMedidas IsNot Nothing AndAlso
                                                         x.EficaciaMedidas.Id > 0)
                If (avDC IsNot Nothing) Then
                    ' The cell is written by column name, which is the moment's Designacao added
                    ' above.
                    row(mom.Designacao) = avDC.EficaciaMedidas.Descricao
                End If
            Next

            dt.Rows.Add(row)

        Next

        Return dt

    End Function

#End Region

#Region "TurmaAvaliacoes"

    ''' <summary>
    ''' Retorna as avaliações QUALITATIVAS DL54 de eficácia das medidas para uma turma
    ''' </summary>
    ''' <param name="idTurma"></param>
    ''' <param name="app"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAvaliacoesPorTurma(app As AppItem, idTurma As Integer, anoLetivo As Integer) As List(Of DL54_AvaliacaoAluno)

        ' Builds one entry per class student with all measures decided. Each entry holds one
        ' DL54_AvaliacaoDisciplina per stored rating record, with the matching observation
        ' attached.
        Dim toReturn As New List(Of DL54_AvaliacaoAluno)

        Dim api = New InovarMais.Avaliacoes.V3.API("", app)

        Dim alunosT = DL54_Service_PorAplicacao.GetAlunosTurma(app, idTurma)

        ' A class with no students returns an empty list before any API call.
        If Not alunosT.Any Then Return toReturn

        '-- obter todos os alunos com todas as decisões tomadas
        Dim idsAlunosComMedidasDecididas = DL54_Service.GetIdsAlunosComMedidasDecididas(anoLetivo,
                                                                                        alunosT.Select(Function(x) x.IdAluno).Distinct.ToList)
        '-- excluir os alunos que tenham medidas pendentes
        alunosT.RemoveAll(Function(x) Not idsAlunosComMedidasDecididas.Contains(x.IdAluno))

        ' Also returns early when every student still has pending measures.
        If Not alunosT.Any Then Return toReturn

        '-- Avals da turma
        Dim avalsAll As IEnumerable(Of Avaliacao) = api.ListarAvaliacoesDaTurmaEActividades(idTurma,
                                                                                             {TiposDeAvaliacaoAPI.DL54_EficaciaMedidas.ToString})

        ' The lookup key is the API's student string, read below with IdAluno.ToString.
        Dim avalsByAluno = avalsAll.ToLookup(Function(x) x.Aluno)

        Dim avalsDescritAll = api.GetAvaliacoesDescritivasTurmaActividades(idTurma, {TiposDeAvaliacaoAPI.DL54_EficaciaMedidasObs.ToString})
        ' The key is student, discipline JSON and moment joined by "##", the same form built for
        ' each rating below.
        Dim avalsDescritByKey = avalsDescritAll.ToLookup(Function(x) BuildKeyAvalDescritiva(x))

        Dim av As DL54_AvaliacaoAluno

        For Each alunoDTO In alunosT

            '-- aluno
            Dim aluno = New DL54_Aluno(alunoDTO.IdAluno, alunoDTO.Nome, alunoDTO.Processo)
            aluno.NumeroOrdem = alunoDTO.NumeroOrdem

            av = New DL54_AvaliacaoAluno
            av.Aluno = aluno

            ' The student is added before its ratings are checked, so students with no ratings
            ' still appear with an empty Avaliacoes list.
            toReturn.Add(av)

            '-- Avals da turma
            Dim alunoAvals As List(Of Avaliacao) = avalsByAluno(alunoDTO.IdAluno.ToString).ToList
            If Not alunoAvals.Any Then Continue For

            ' Grouping is by the exact discipline JSON text, and each group is deserialised once.
            Dim avalsByDiscip = alunoAvals.GroupBy(Function(x) x.Disciplina)

            For Each avsD In avalsByDiscip '-- para cada disciplina no q tenha avaliações

                '-- obter propostas
                Dim discDTO = avsD.First.Disciplina.FromJson(Of Semestres.DTODisciplina)()

                ' One entry per record, so a discipline rated in three moments adds three entries
                ' for the student.
                For Each avA In avsD '-- grava as avals de uma dada disciplina

                    Dim medidas = DL54_AvaliacaoMedidas.FromID(EnsinoBasico.UtilService.CInteger(avA.NotaValor, 0))

                    Dim discip As New DL54_AvaliacaoDisciplina
                    discip.Disciplina = New DL54_Disciplina(discDTO.IdDisciplina, discDTO.IdGrupo, discDTO.IdTipo)
                    discip.Avaliacao = New DL54_AvaliacaoMedidasMomento With {
                        .MomentoAvaliacao = avA.Momento,
                        .EficaciaMedidas = medidas
                    }

                    ' The observation is matched on the record's own student, discipline text and
                    ' moment. If several match, the first is used.
                    Dim avDesc = avalsDescritByKey(
                    BuildKeyAvalDescritiva(avA.Aluno, avA.Disciplina, avA.Momento)) _
                        .FirstOrDefault

                    If avDesc IsNot Nothing Then discip.Avaliacao.Obs = avDesc.Descricao

                    '-- add eval to Aluno
                    av.Avaliacoes.Add(discip)

                Next

            Next

        Next

        Return toReturn

    End Function

    ''' <summary>
    ''' Returns the ratings of one student in one class and moment, one entry per record with its
    ''' observation. Unlike the class and discipline reads, no enrolment or decided-measures filter
    ''' is applied.
    ''' </summary>
    Public Shared Function GetAvaliacoesPorAluno(app As AppItem, idTurma As Integer, idAluno As Integer, momento As Integer) As List(Of DL54_AvaliacaoDisciplina)

        Dim toReturn As New List(Of DL54_AvaliacaoDisciplina)

        Dim api = New InovarMais.Avaliacoes.V3.API("", app)

        Dim avals As IEnumerable(Of Avaliacao) = api.ListarAvaliacoesDoAlunoTurmaMomentoActividade(idAluno, idTurma, momento,
                                                                                                    TiposDeAvaliacaoAPI.DL54_EficaciaMedidas.ToString)

        Dim avalsDesc As IEnumerable(Of AvaliacaoDescritiva) = api.GetAvaliacoesDescritivasDoAlunoTurmaMomentoActividade(idAluno, idTurma, momento,
                                                                                                                         TiposDeAvaliacaoAPI.DL54_EficaciaMedidasObs.ToString)

        ' Observations are keyed the same way as in GetAvaliacoesPorTurma.
        Dim avalsDescByKey = avalsDesc.ToLookup(Function(x) BuildKeyAvalDescritiva(x))

        Dim avalsByDisciplina = avals.GroupBy(Function(x) x.Disciplina)

        For Each avsD In avalsByDisciplina '-- para cada disciplina no q tenha avaliações

            '-- obter propostas
            Dim discDTO = avsD.First.Disciplina.FromJson(Of Semestres.DTODisciplina)()

            For Each avA In avsD '-- grava as avals de uma dada disciplina

                ' Same conversion as the other reads: the rating id is read from NotaValor as text
                ' with 0 as the fallback argument.
                Dim medidas = DL54_AvaliacaoMedidas.FromID(EnsinoBasico.UtilService.CInteger(avA.NotaValor, 0))

                Dim discip As New DL54_AvaliacaoDisciplina
                discip.Disciplina = New DL54_Disciplina(discDTO.IdDisciplina, discDTO.IdGrupo, discDTO.IdTipo)
                discip.Avaliacao = New DL54_AvaliacaoMedidasMomento With {
                    .MomentoAvaliacao = avA.Momento,
                    .EficaciaMedidas = medidas
                }

                Dim avDesc = avalsDescByKey(
                BuildKeyAvalDescritiva(avA.Aluno, avA.Disciplina, avA.Momento)) _
                  .FirstOrDefault

                If avDesc IsNot Nothing Then discip.Avaliacao.Obs = avDesc.Descricao

                '-- add eval to Aluno
                toReturn.Add(discip)

            Next

        Next

        Return toReturn

    End Function

#End Region

#Region "Auxs"

    ''' <summary>
    ''' Joins the three parts with "##". For example, ("42", "{...}", "3") gives "42##{...}##3".
    ''' This key is separate from the single "#" key used in GetAvaliacoesPorDisciplina.
    ''' </summary>
    Private Shared Function BuildKeyAvalDescritiva(aluno As String, disciplina As String, momento As String) As String

        Return String.Join("##", aluno, disciplina, momento)

    End Function

    ''' <summary>
    ''' Observation records go through the same three-part overload as rating fields, so both sides
    ''' build identical keys.
    ''' </summary>
    Private Shared Function BuildKeyAvalDescritiva(av As AvaliacaoDescritiva) As String

        Return BuildKeyAvalDescritiva(av.Aluno, av.Disciplina, av.Momento)

    End Function

#End Region

End Class
