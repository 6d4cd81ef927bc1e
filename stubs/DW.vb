' Stand-in for the larger system's data warehouse (DW): the loader builds the warehouse's students
' from EscolaStore's enrolments and final grades; the list extensions compute counts, pass rates,
' averages, minima and maxima from those grades.
Imports System.Runtime.CompilerServices

Namespace DW

    Public Enum PeriodsEnum
        Period1 = 1
        Period2 = 2
        Period3 = 3
    End Enum

    Public Enum RegistrationSituationEnum
        Matriculado = 0
        Interrompido = 1
        Assiduo = 2
        Transferido = 3
        TransferidoSemHorario = 4
        Anulado = 5
        RetidoPorExclusaoPorFaltas = 6
    End Enum

    Public Class LevelEnum
        Public ReadOnly Property Ordem As Integer

        Private Sub New(ordem As Integer)
            Me.Ordem = ordem
        End Sub

        Public Shared ReadOnly P3 As New LevelEnum(-3), P4 As New LevelEnum(-2), P5 As New LevelEnum(-1)
        Public Shared ReadOnly Y1 As New LevelEnum(1), Y2 As New LevelEnum(2), Y3 As New LevelEnum(3), Y4 As New LevelEnum(4)
        Public Shared ReadOnly Y5 As New LevelEnum(5), Y6 As New LevelEnum(6), Y7 As New LevelEnum(7), Y8 As New LevelEnum(8)
        Public Shared ReadOnly Y9 As New LevelEnum(9), Y10 As New LevelEnum(10), Y11 As New LevelEnum(11), Y12 As New LevelEnum(12)
        ''' <summary>The vocational years.</summary>
        Public Shared ReadOnly PY10 As New LevelEnum(110), PY11 As New LevelEnum(111), PY12 As New LevelEnum(112)

        Private Shared ReadOnly Todos As LevelEnum() = {P3, P4, P5, Y1, Y2, Y3, Y4, Y5, Y6, Y7, Y8, Y9, Y10, Y11, Y12, PY10, PY11, PY12}
        Public Shared ReadOnly AnosSecundario As LevelEnum() = {Y10, Y11, Y12}
        Public Shared ReadOnly AnosProfissional As LevelEnum() = {PY10, PY11, PY12}

        Public Shared Function GetLevelsBetween(inicio As LevelEnum, fim As LevelEnum) As LevelEnum()
            Return Todos.Where(Function(l) l.Ordem >= inicio.Ordem AndAlso l.Ordem <= fim.Ordem).ToArray()
        End Function

        ''' <summary>Grades run 1 to 5 up to the 9th year, 0 to 20 from then on.</summary>
        Friend ReadOnly Property NotaMinimaPositiva As Double
            Get
                Return If(Ordem <= 9, 3, 10)
            End Get
        End Property
    End Class

    Public Class WareHouse
        Public Property Students As New List(Of Entities.Student)
    End Class

    Public Class DataWareHouseLoader
        Private ReadOnly _anoLetivo As Integer
        Private ReadOnly _levels As LevelEnum()

        ''' <summary>
        ''' This stub keeps only anoLetivo and levels; azores and nifEscola are not used, so the
        ''' warehouse is built from EscolaStore whatever they are.
        ''' </summary>
        Public Sub New(anoLetivo As Integer, azores As Boolean, nifEscola As String, levels As LevelEnum())
            _anoLetivo = anoLetivo
            _levels = levels
        End Sub

        ''' <summary>
        ''' The opcoes flags are not read in this stub.
        ''' </summary>
        Public Function GetWareHouse(ParamArray opcoes As Boolean()) As WareHouse
            Dim wh As New WareHouse
            For Each m In EscolaStore.Matriculas
                Dim turma = EscolaStore.TurmaDe(m.IdTurma)
                If turma Is Nothing OrElse turma.AnoLetivo <> _anoLetivo Then Continue For
                Dim ano = EscolaStore.AnosEscolares.Find(Function(a) a.Id = turma.IdAno)
                If ano Is Nothing OrElse Not _levels.Contains(ano.Level) Then Continue For
                Dim st As New Entities.Student With {.Number = EscolaStore.AlunoDe(m).Processo.ToString()}
                st.Matricula.Level = ano.Level
                st.Matricula.Situation = CType(m.IdSituacao, RegistrationSituationEnum)
                For Each n In EscolaStore.NotasFinais.Where(Function(x) x.IdMatricula = m.Id)
                    If Not st.Notas.ContainsKey(n.Periodo) Then st.Notas(n.Periodo) = New List(Of Double)
                    st.Notas(n.Periodo).Add(n.Valor)
                Next
                wh.Students.Add(st)
            Next
            Return wh
        End Function
    End Class

    Public Module StudentListExtensions
        <Extension>
        Public Function CountDistinct(students As List(Of Entities.Student)) As Integer
            Return students.Select(Function(s) s.Number).Distinct().Count()
        End Function

        Private Function Notas(students As List(Of Entities.Student), p As PeriodsEnum) As List(Of Tuple(Of Double, LevelEnum))
            Return students.Where(Function(s) s.Notas.ContainsKey(p)).SelectMany(Function(s) s.Notas(p).Select(Function(n) Tuple.Create(n, s.Matricula.Level))).ToList()
        End Function

        <Extension>
        Public Function PercentagemNotasPositivas(students As List(Of Entities.Student), p As PeriodsEnum) As Double
            Dim todas = Notas(students, p)
            If todas.Count = 0 Then Return 0
            Return Math.Round(todas.Where(Function(n) n.Item1 >= n.Item2.NotaMinimaPositiva).Count() / todas.Count * 100, 1)
        End Function

        <Extension>
        Public Function MediaNotasNumericas(students As List(Of Entities.Student), p As PeriodsEnum) As Double
            Dim todas = Notas(students, p)
            If todas.Count = 0 Then Return 0
            Return Math.Round(todas.Average(Function(n) n.Item1), 2)
        End Function

        <Extension>
        Public Function GetMinMaxNotasNumericas(students As List(Of Entities.Student), p As PeriodsEnum) As Tuple(Of Double, Double)
            Dim todas = Notas(students, p)
            If todas.Count = 0 Then Return Tuple.Create(0.0, 0.0)
            Return Tuple.Create(todas.Min(Function(n) n.Item1), todas.Max(Function(n) n.Item1))
        End Function
    End Module

End Namespace

Namespace DW.Entities
    Public Class Registration
        Public Property Level As LevelEnum
        Public Property Situation As RegistrationSituationEnum
    End Class

    Public Class Student
        Public Property Number As String
        Public Property Matricula As New Registration
        Public Property Notas As New Dictionary(Of PeriodsEnum, List(Of Double))
    End Class
End Namespace
