''' <summary>
''' Holds one moment's efficacy rating of measures, with an observation and a flag set when the
''' rating was computed. Calcular derives the rating by comparing two grades. TemAvaliacao and
''' TemObsSemAvaliacao report whether a real rating exists and whether an observation lacks one.
''' </summary>
Public Class DL54_AvaliacaoMedidasMomento
    Public Property EficaciaMedidas As DL54_AvaliacaoMedidas
    Public Property MomentoAvaliacao As String
    Public Property IdProfessor As Integer
    Public Property IsCalculada As Boolean
    Public Property Obs As String

    ''' <summary>
    ''' The grades are ordered from low to high, so the list index ranks a qualitative grade, from
    ''' "I" at 0 to "MB" at 3.
    ''' </summary>
    Public Shared ReadOnly NotasQualitativas As List(Of String) = New String() {"I", "S", "B", "MB"}.ToList()

    Public Sub Calcular(notaAnterior As String, notaAtual As String)
        ' If either grade is blank, both EficaciaMedidas and IsCalculada are left untouched.
        If Not String.IsNullOrWhiteSpace(notaAnterior) AndAlso Not String.IsNullOrWhiteSpace(notaAtual) Then
            Dim util = New InovarServices.GLOBAL_.UtilService()
            Dim anterior As Integer = util.CInteger(notaAnterior, -1)
            Dim atual As Integer = util.CInteger(notaAtual, -1)
            ' A value of -1 marks a grade that did not convert to an integer, and both grades must
            ' then be qualitative. For example, "3" with "B" returns without a rating.
            If anterior = -1 OrElse atual = -1 Then
                notaAnterior = notaAnterior.ToUpper()
                notaAtual = notaAtual.ToUpper()
                If {notaAnterior, notaAtual}.All(Function(x) NotasQualitativas.Contains(x)) Then
                    anterior = NotasQualitativas.IndexOf(notaAnterior)
                    atual = NotasQualitativas.IndexOf(notaAtual)
                Else
                    Return
                End If
            End If

            ' An improvement gives Eficazes, a decline gives NadaEficazes and no change gives
            ' PoucoEficazes. For example, "S" (1) to "B" (2) gives Eficazes.
            If atual > anterior Then
                EficaciaMedidas = DL54_AvaliacaoMedidas.Eficazes
            ElseIf atual < anterior Then
                EficaciaMedidas = DL54_AvaliacaoMedidas.NadaEficazes
            Else
                EficaciaMedidas = DL54_AvaliacaoMedidas.PoucoEficazes
            End If
            IsCalculada = True
        End If
    End Sub

    Public Function TemAvaliacao() As Boolean
        Return EficaciaMedidas IsNot Nothing AndAlso DL54_AvaliacaoMedidas.IsAvaliacao(EficaciaMedidas.Id)
    End Function

    Public Function TemObsSemAvaliacao() As Boolean
        Return Not String.IsNullOrWhiteSpace(Obs) AndAlso Not TemAvaliacao()
    End Function
End Class
