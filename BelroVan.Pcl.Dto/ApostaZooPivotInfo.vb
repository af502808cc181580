' Flat row that joins a bet's header (ids, emission, status, money columns) with one zoo selection
' detail (modality, races, selection, fractions, result) and its extraction. Most members are
' plain stored values. Each read-only property is marked JsonIgnore, so it is never serialized and
' is recomputed on every read from the stored fields, either by simple arithmetic or by a call
' into ModalidadeZoo keyed on ModalidadeZooId. Because of this, only the stored fields need to
' round-trip through JSON.
Imports System.ComponentModel.DataAnnotations


Public Class ApostaZooPivotInfo

    Public Property ApostaId As Int64

    Public Property SequenciaId As Int64

    Public Property Localizador As Int64

    Public Property Referencia As String

    Public Property ClienteId As Int32

    Public Property AgenciaId As Int32

    Public Property AgenteId As Int32

    Public Property Emissao As DateTime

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

    Public Property LocalidadeId As Int32

    Public Property LocalidadeNome As String

    Public Property RoteiroId As Int32

    Public Property RoteiroNome As String

    Public Property RegionalId As Int32

    Public Property RegionalNome As String

    ''' <summary>
    ''' Sum of the two stored commission columns, for example 2.50 placement plus 1.00 sale gives
    ''' 3.50, so either input can change without going stale.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property VlComissaoTotal As Decimal
        Get
            Return VlComissaoColocacao + VlComissaoVenda
        End Get
    End Property

    ''' <summary>
    ''' Prize plus refund, for example 100 plus 5 gives 105. It is derived on each read, so it
    ''' always matches the two stored values.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property VlPremioEDevolucao As Decimal
        Get
            Return VlPremio + VlDevolucao
        End Get
    End Property





    ''' <summary>
    ''' From here on, the fields describe one selection detail. The string defaults of "" and the
    ''' numeric defaults of 0 mean a row built without detail data still holds no Nothing strings,
    ''' while Rateado starts as True.
    ''' </summary>
    Public Property Sequencia As Integer

    Public Property ModalidadeZooId As ModalidadeZoo.ENModalidadeZoo

    ''' <summary>
    ''' Defaults to "" so that CorridasLabel hands ModalidadeZoo an empty string rather than
    ''' Nothing, unless Nothing is assigned explicitly.
    ''' </summary>
    Public Property Corridas As String = ""

    Public Property Complemento As String = ""

    Public Property Selecao As String = ""

    Public Property Valor As Decimal = 0

    Public Property Rateado As Boolean = True

    Public Property ValorNumero As Decimal = 0

    Public Property QtSelecao As Integer = 0

    Public Property QtFracao As Integer = 0

    Public Property ValorFracao As Decimal = 0

    Public Property ValorTotal As Decimal = 0

    Public Property Resultado As ModalidadeZoo.ENResultado

    Public Property VlPremioDetalhe As Decimal

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ModalidadeSigla As String
        Get
            Return ModalidadeZoo.GetSigla(ModalidadeZooId)
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ModalidadeNome As String
        Get
            Return ModalidadeZoo.GetNome(ModalidadeZooId)
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property CorridasLabel As String
        Get
            Return ModalidadeZoo.GetCorridasLabel(ModalidadeZooId, Corridas)
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ComplementoLabel As String
        Get
            Return ModalidadeZoo.GetComplementoLabel(ModalidadeZooId, Complemento)
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property SelecaoLabel As String
        Get
            ' The selection text is rendered by ModalidadeZoo using the fixed extra arguments
            ' shown, the same on every read.
            Return ModalidadeZoo.GetSelecao2View(Selecao, ModalidadeZooId, 50, False, "", Nothing)
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ResultadoLabel As String
        Get
            ' Enum ToString gives the member name, or the numeric value as text when the stored
            ' value matches no defined member.
            Return Resultado.ToString()
        End Get
    End Property


    Public Property ExtracaoId As Int64


    Public Property ExtracaoData As DateTime


    Public Property ExtracaoNome As String


    Public Property PracaExtracaoId As Int32


    Public Property PracaExtracaoNome As String = ""


    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ExtracaoLabel As String
        Get
            ' The "/" in the format is the current culture's date separator. Day 5 of month 3 at
            ' 14:30 renders as "05/03/" plus a two-digit year and " 14:30", then a space and the
            ' name. A name of Nothing concatenates as empty.
            Return ExtracaoData.ToString("dd/MM/yy HH:mm") & " " & ExtracaoNome
        End Get
    End Property
End Class
