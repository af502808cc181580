' Two flat data classes that carry bet data, probably for JSON exchange via Newtonsoft.Json.
' ApostaPivotInfo holds one bet with its amounts, status and related names already resolved, so no
' further lookups are needed. ApostaZooInfo holds one selection line of a zoo-type bet. Each
' read-only property is marked JsonIgnore, so it is left out when the object is serialized and is
' recomputed from the stored fields each time it is read.
Imports Newtonsoft.Json

Public Class ApostaPivotInfo

    Public Property ApostaId As Long
    Public Property SequenciaId As Long
    Public Property Localizador As Long
    Public Property Referencia As String
    Public Property ClienteId As Integer
    Public Property AgenciaId As Integer
    Public Property AgenteId As Integer
    Public Property Emissao As Date
    Public Property Status As Aposta.ENStatus
    Public Property QtJogo As Integer
    Public Property TxPremioOriginal As Decimal
    Public Property TxPremioCotado As Decimal
    Public Property TxPremioAjustado As Boolean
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
    Public Property TipoApostaId As TipoAposta.ENTipo
    Public Property TipoApostaNome As String
    Public Property FaixaSelecao As Integer
    Public Property Selecao As String
    Public Property RifaId As Long
    Public Property RifaTitulo As String
    Public Property RifaDataSorteio As Date
    Public Property BolaoId As Long
    Public Property BolaoNome As String
    Public Property PontosBolao As Integer
    Public Property PosicaoBolao As Integer
    Public Property Nsu As String
    Public Property QtImpressao As Integer

    ''' <summary>
    ''' Total commission is the placement commission plus the sale commission, for example 2.50 +
    ''' 1.00 = 3.50.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property VlComissaoTotal As Decimal
        Get
            Return (VlComissaoColocacao + VlComissaoVenda)
        End Get
    End Property

    ''' <summary>
    ''' Agent net is the gross bet minus the amount paid minus both commissions, for example 100 -
    ''' 30 - 3.50 = 66.50. The result can be negative when payouts are larger than sales.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property VlLiquidoAgente As Decimal
        Get
            Return (VlApostaBruta - VlPago - VlComissaoTotal)
        End Get
    End Property

    ''' <summary>
    ''' Adds the prize and the refund so that both outflows can be shown as one figure.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property VlPremioEDevolucao As Decimal
        Get
            Return (VlPremio + VlDevolucao)
        End Get
    End Property

    Public Property ExtracaoId As Long

    Public Property ExtracaoData As Date

    Public Property ExtracaoNome As String

    Public Property PracaExtracaoId As Integer

    ''' <summary>
    ''' Starts as an empty string, so it is not Nothing unless a caller or the deserializer sets it
    ''' that way.
    ''' </summary>
    Public Property PracaExtracaoNome As String = ""

    <JsonIgnore()> _
    Public ReadOnly Property ExtracaoLabel As String
        Get
            ' The slash and colon in this custom format are the current culture's date and time
            ' separators, so the text depends on culture. An unset ExtracaoData (Date.MinValue)
            ' gives "01/01/01 00:00".
            Return ExtracaoData.ToString("dd/MM/yy HH:mm") & " " & ExtracaoNome
        End Get
    End Property

    <JsonIgnore()> _
    Public ReadOnly Property TipoApostaSigla As String
        Get
            ' Looked up from TipoApostaId on every read and never stored, so it always matches the
            ' current type.
            Return TipoAposta.GetSigla(TipoApostaId)
        End Get
    End Property

    Public Property BolaoDezenaId As Long

    Public Property BolaoDezenaTitulo As String

    Public Property BolaoDezenaDataSorteio As Date

    Public Property RepresentanteId As Integer
    Public Property RepresentanteNome As String

    Public Property ApostaIdTerceiros As String

    Public Property Corridas As String


End Class


''' <summary>
''' A selection line is identified by Sequencia and ModalidadeZooId. Its display labels are built by
''' ModalidadeZoo helpers from the raw strings.
''' </summary>
Public Class ApostaZooInfo
    Public Property Sequencia As Integer

    Public Property ModalidadeZooId As ModalidadeZoo.ENModalidadeZoo

    <JsonIgnore()> _
    Public ReadOnly Property ModalidadeSigla As String
        Get
            Return ModalidadeZoo.GetSigla(ModalidadeZooId)
        End Get
    End Property

    <JsonIgnore()> _
    Public ReadOnly Property ModalidadeNome As String
        Get
            Return ModalidadeZoo.GetNome(ModalidadeZooId)
        End Get
    End Property

    ''' <summary>
    ''' Corridas, Complemento and Selecao default to empty strings, so the label helpers get a
    ''' string when these are never assigned.
    ''' </summary>
    Public Property Corridas As String = ""

    <JsonIgnore()> _
    Public ReadOnly Property CorridasLabel As String
        Get
            Return ModalidadeZoo.GetCorridasLabel(ModalidadeZooId, Corridas)
        End Get
    End Property

    Public Property Complemento As String = ""

    <JsonIgnore()> _
    Public ReadOnly Property ComplementoLabel As String
        Get
            Return ModalidadeZoo.GetComplementoLabel(ModalidadeZooId, Complemento)
        End Get
    End Property

    Public Property Selecao As String = ""

    <JsonIgnore()> _
    Public ReadOnly Property SelecaoLabel As String
        Get
            ' The extra arguments are fixed, so every instance builds this label the same way.
            Return ModalidadeZoo.GetSelecao2View(Selecao, ModalidadeZooId, 50, False, "", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' These amounts and counts are stored as given. The class does not enforce any relation
    ''' between them, such as ValorTotal against Valor.
    ''' </summary>
    Public Property Valor As Decimal = 0
    Public Property Rateado As Boolean = True

    Public Property ValorNumero As Decimal = 0
    Public Property QtSelecao As Integer = 0
    Public Property QtFracao As Integer = 0
    Public Property ValorFracao As Decimal = 0
    Public Property ValorTotal As Decimal = 0

    Public Property Resultado As ModalidadeZoo.ENResultado

    <JsonIgnore()> _
    Public ReadOnly Property ResultadoLabel As String
        Get
            ' Gives the enum member name, or the number as text if the value is not a defined
            ' member.
            Return Resultado.ToString
        End Get
    End Property

    Public Property VlPremio As Decimal

End Class
