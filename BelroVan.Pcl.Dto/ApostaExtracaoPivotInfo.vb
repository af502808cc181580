' Flat record of one bet tied to a draw, combining identifiers, monetary amounts, status and the
' names of the agent, agency, locality, route, regional and draw location. Stored properties are
' serialized by Newtonsoft.Json. The read-only properties marked JsonIgnore are left out of the
' JSON and are recomputed from the stored fields each time they are read. Those derived values
' therefore stay consistent with the amounts a consumer fills in.
Imports Newtonsoft.Json

Public Class ApostaExtracaoPivotInfo

    Public Property ApostaId As Long
    Public Property SequenciaId As Long
    Public Property Localizador As Long
    Public Property Referencia As String

    Public Property ClienteId As Integer

    Public Property AgenciaId As Integer
    Public Property AgenteId As Integer

    Public Property Emissao As Date
    Public Property Status As Aposta.ENStatus

    Public Property TxPremioCotado As Decimal
    Public Property VlPremioCotado As Decimal
    Public Property VlPremioMaximo As Decimal
    Public Property VlApostaBruta As Decimal
    Public Property VlComissaoColocacao As Decimal
    Public Property VlApostaLiquida As Decimal

    Public Property VlPerda As Decimal
    Public Property VlPremio As Decimal
    Public Property VlDevolucao As Decimal

    Public Property VlPrescrito As Decimal
    Public Property VlPendente As Decimal

    Public Property VlRecebido As Decimal
    Public Property VlPago As Decimal
    Public Property VlSaldo As Decimal
    Public Property VlComissaoVenda As Decimal

    Public Property Observacao As String


    Public Property AgenteNome As String
    Public Property AgenciaNome As String

    Public Property LocalidadeId As Integer
    Public Property LocalidadeNome As String

    Public Property RoteiroId As Integer
    Public Property RoteiroNome As String

    Public Property RegionalId As Integer
    Public Property RegionalNome As String

    Public Property FaixaSelecao As Integer
    Public Property Selecao As String

    Public Property TipoApostaId As TipoAposta.ENTipo

    Public Property ExtracaoId As Long
    Public Property ExtracaoNome As String
    Public Property ExtracaoData As Date

    ''' <summary>
    ''' Total commission adds the placement and sale commissions, so placement 2.50 and sale 1.00
    ''' give 3.50.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property VlComissaoTotal As Decimal
        Get
            Return VlComissaoColocacao + VlComissaoVenda
        End Get
    End Property

    ''' <summary>
    ''' Net left with the agent is the gross stake minus payouts minus total commission. For
    ''' example, a gross of 100, 30 paid and 10 commission give 60. It turns negative when payouts
    ''' and commission exceed the gross.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property VlLiquidoAgente As Decimal
        Get
            Return VlApostaBruta - VlPago - VlComissaoTotal
        End Get
    End Property

    ''' <summary>
    ''' Sums the prize and refund amounts, so a prize of 40 and a refund of 5 give 45.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property VlPremioEDevolucao As Decimal
        Get
            Return VlPremio + VlDevolucao
        End Get
    End Property

    Public Property PracaExtracaoId As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing when no value is assigned.
    ''' </summary>
    Public Property PracaExtracaoNome As String = ""

    ''' <summary>
    ''' Formats the draw date as day/month/two-digit year with a 24-hour time, followed by a space
    ''' and the draw name. The "/" and ":" in the format are replaced by the current culture's
    ''' separators.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ExtracaoLabel As String
        Get
            Return ExtracaoData.ToString("dd/MM/yy HH:mm") & " " & ExtracaoNome
        End Get
    End Property

    ''' <summary>
    ''' Computed on each read by passing TipoApostaId to TipoAposta.GetSigla.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property TipoApostaSigla As String
        Get
            Return TipoAposta.GetSigla(TipoApostaId)
        End Get
    End Property

    ''' <summary>
    ''' Computed on each read by passing TipoApostaId to TipoAposta.GetNome.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property TipoApostaNome As String
        Get
            Return TipoAposta.GetNome(TipoApostaId)
        End Get
    End Property

End Class
