' Holds one bet's identifiers, amounts, related lists and display names as a data object
' serialized with Newtonsoft.Json. Stored amounts are plain properties, while the
' JsonIgnore-marked read-only properties work out totals and labels from them on each read, so
' these are left out of JSON output and never drift from their inputs.
Imports Newtonsoft.Json

Public Class ApostaInfo
    Property ApostaId As Long
    Property SequenciaId As Long
    Property Localizador As Long
    Property Referencia As String
    Property ClienteId As Integer
    Property AgenciaId As Integer
    Property AgenteId As Integer
    Property Emissao As DateTime
    Property Status As Aposta.ENStatus
    Property QtJogo As Integer
    Property TxPremioOriginal As Decimal
    Property TxPremioCotado As Decimal
    Property TxPremioAjustado As Boolean
    Property VlPremioCotado As Decimal

    <JsonIgnore>
    Public ReadOnly Property VlComissaoTotal As Decimal
        Get
            ' Adds placement and sales commission. VlLiquidoAgente below depends on this sum.
            Return VlComissaoColocacao + VlComissaoVenda
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property VlLiquidoAgente As Decimal
        Get
            ' Net owed to the agent: gross stake, minus what was paid, minus both commissions. For
            ' example, gross 100, paid 30 and commissions 5 + 10 give 55.
            Return VlApostaBruta - VlPago - VlComissaoTotal
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property VlSaldoInvertido As Decimal
        Get
            ' Flips the sign of the balance, so 20 becomes -20 and -20 becomes 20.
            Return VlSaldo * -1
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property VlPremioEDevolucao As Decimal
        Get
            ' Prize and refund combined. Both are stored separately below.
            Return VlPremio + VlDevolucao
        End Get
    End Property

    Property VlPremioMaximo As Decimal
    Property VlApostaBruta As Decimal
    Property VlComissaoColocacao As Decimal
    Property VlApostaLiquida As Decimal
    Property VlPerda As Decimal
    Property VlPremio As Decimal
    Property VlDevolucao As Decimal
    Property VlPrescrito As Decimal
    Property VlPendente As Decimal
    Property VlRecebido As Decimal
    Property VlPago As Decimal
    Property VlSaldo As Decimal
    Property VlComissaoVenda As Decimal

    Property Observacao As String
    Overridable Property FinalizadoraId As Integer
    Property FinalizadoraNome As String
    Property Nsu As String
    Property QtImpressao As Integer
    Property Odds As List(Of ApostaOddInfo)
    Property Zoo As List(Of ApostaZooInfo)
    Property LancamentosTesouraria As List(Of LancamentoTesourariaInfo)
    Property EventosBolao As List(Of ApostaBolaoInfo)
    Property CartelasBingo As List(Of ApostaCartelaBingoInfo)

    Property AgenteNome As String
    Property AgenciaNome As String

    Property TipoApostaId As TipoAposta.ENTipo
    Property TipoApostaNome As String
    Property FaixaSelecao As Integer
    Property Selecao As String

    Property ExtracaoId As Long
    Property ExtracaoNome As String
    Property ExtracaoData As DateTime
    <JsonIgnore>
    ReadOnly Property ExtracaoLabel As String
        Get
            ' Day/month/two-digit-year and 24-hour time, then a space and the draw name. In .NET
            ' format strings, "/" and ":" are replaced by the current culture's separators.
            Return Me.ExtracaoData.ToString("dd/MM/yy HH:mm") & " " & ExtracaoNome
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property TipoApostaSigla As String
        Get
            ' Recomputed from TipoApostaId on every read, so it always follows the current type.
            Return TipoAposta.GetSigla(TipoApostaId)
        End Get
    End Property

    Property RifaId As Long
    Property RifaTitulo As String
    Property RifaDataSorteio As DateTime

    Property BolaoId As Long
    Property BolaoNome As String
    Property BolaoInicio As DateTime
    Property BolaoFinal As DateTime
    Property PontosBolao As Integer
    Property PosicaoBolao As Integer
    Property SomaCotacao As Decimal

    Property DataLiberacaoPgtoPremio As DateTime
    ''' <summary>
    ''' Starts as an empty string rather than Nothing on a new instance, as do PracaExtracaoNome and
    ''' Corridas.
    ''' </summary>
    Property MensagemPgtoPremio As String = ""

    Property PracaExtracaoId As Integer
    Property PracaExtracaoNome As String = ""

    Property SubCentroCustoId As Integer

    Property BolaoDezenaId As Long
    Property BolaoDezenaTitulo As String
    Property BolaoDezenaDataSorteio As DateTime
    ''' <summary>
    ''' Starts as an empty list so entries can be added right away. The other list properties start
    ''' as Nothing.
    ''' </summary>
    Property Logs As List(Of String) = New List(Of String)

    Property ApostaIdTerceiros As String
    Property DestinoSlip As Aposta.ENDestinoSlip
    Property UsuarioIdCriacao As Integer

    Property AgenciaTagInterno As String

    Property Corridas As String = ""
End Class
