''' <summary>
''' Defines a fixed set of efficacy levels for measures, each with an id, a description and an
''' abbreviation. The private constructor limits the instances to the five shared fields. FromID
''' maps stored ids back to those fields, GetAllAsLegenda builds a display legend, and IsAvaliacao
''' separates real ratings from the placeholder and not-applicable values.
''' </summary>
Public Class DL54_AvaliacaoMedidas
    Public Property Id As Integer
    Public Property Descricao As String
    Public Property Sigla As String

    Public Shared ReadOnly NaoAvaliado As New DL54_AvaliacaoMedidas(0, "", "") ' Para iniciar o select
    Public Shared ReadOnly Eficazes As New DL54_AvaliacaoMedidas(1, "Eficazes", "E")
    Public Shared ReadOnly PoucoEficazes As New DL54_AvaliacaoMedidas(2, "Pouco eficazes", "PE")
    Public Shared ReadOnly NadaEficazes As New DL54_AvaliacaoMedidas(3, "Nada eficazes", "NE")
    Public Shared ReadOnly NaoAplicavel As New DL54_AvaliacaoMedidas(4, "Não aplicável", "na")

    Private Sub New(id As Integer, descr As String, sigla As String)
        Me.Id = id
        Me.Descricao = descr
        Me.Sigla = sigla
    End Sub

    Public Shared Function FromID(id As Integer) As DL54_AvaliacaoMedidas
        Select Case id
            Case 1
                Return Eficazes
            Case 2
                Return PoucoEficazes
            Case 3
                Return NadaEficazes
            Case 4
                Return NaoAplicavel
        End Select
        ' Any id outside 1 to 4, including 0, falls back to NaoAvaliado.
        Return NaoAvaliado
    End Function

    Public Shared Function GetAllAsLegenda() As String
        ' NaoAvaliado is left out, giving "NE - Nada eficazes; PE - Pouco eficazes; E - Eficazes;
        ' na - Não aplicável".
        Dim legendas = From itm In {NadaEficazes, PoucoEficazes, Eficazes, NaoAplicavel} Select String.Format("{0} - {1}", itm.Sigla, itm.Descricao)
        Return String.Join("; ", legendas)
    End Function

    Public Shared Function IsAvaliacao(id As Integer) As Boolean
        ' Only ids 1 to 3 count as ratings, so NaoAplicavel (4) and NaoAvaliado (0) both return
        ' False.
        Return {Eficazes.Id, PoucoEficazes.Id, NadaEficazes.Id}.Contains(id)
    End Function
End Class
