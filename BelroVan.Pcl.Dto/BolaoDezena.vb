' Plain data classes for one draw record and the messages built around it; the only logic is one
' computed, non-serialized date. BolaoDezena holds the full record, with notes on each property's
' database column type. BolaoDezenaInfo repeats most of its fields and adds two PracaRifa display
' fields. BolaoDezenaResultado carries only the result fields. MudancaStatusBolaoDezena and
' FinalizarBolaoDezena carry an id, a user id and a history text, and the first also carries a
' target status. The other classes reuse the enums nested in BolaoDezena, so changing those enums
' changes every class here.
Imports Newtonsoft.Json

''' <summary>
''' Bolões em Dezenas
''' </summary>
Public Class BolaoDezena

#Region " Enums "

    ''' <summary>
    ''' Implicit numbering gives Indisponivel = 0 and Disponivel = 1, which is what the integer
    ''' column noted on Disponivel would hold.
    ''' </summary>
    Public Enum ENDisponibilidade
        Indisponivel
        Disponivel
    End Enum
    ''' <summary>
    ''' Implicit values are Aberto = 0, Fechado = 1, Cancelado = 2 and Finalizado = 3, so reordering
    ''' or inserting members would change what each stored integer means.
    ''' </summary>
    Public Enum ENStatus
        Aberto
        Fechado
        Cancelado
        Finalizado
    End Enum
    Public Enum ENStatusResultado
        AConfirmar
        Confirmado
    End Enum

#End Region

    Public Property BolaoDezenaId As Long
    Public Property Titulo As String = "" '--varchar(60) NOT NULL
    Public Property SubTitulo As String = "" '--varchar(60) NOT NULL
    Public Property Icone As String = "" '--varchar(60) NOT NULL
    Public Property PracaRifaId As Integer = 0 '--integer NOT NULL DEFAULT 0,
    Public Property RegulamentoId As Integer = 0 '--integer NOT NULL DEFAULT 0, 
    Public Property QtDezenas As Integer = 0 '--integer NOT NULL DEFAULT 0,
    Public Property DataSorteio As Date '--timestamp NOT NULL
    Public Property OffSetDisponibilidade As Integer '--integer NOT NULL,

    ''' <summary>
    ''' The default Aberto has the value 0, matching the DEFAULT 0 noted for the column.
    ''' </summary>
    Public Property Status As ENStatus = ENStatus.Aberto '--integer NOT NULL  DEFAULT 0,
    Public Property DataStatus As Date '--timestamp NOT NULL,
    Public Property HistoricoStatus As String = "" '--text
    Public Property Disponibilidade As ENDisponibilidade '--integer NOT NULL,
    Public Property TStamp() As Byte() '--timestamp DEFAULT LOCALTIMESTAMP,
    Public Property Alteracao As Date '--time DEFAULT LOCALTIME,    
    Public Property Observacao As String = "" '--text

    'cotas
    Public Property VlBilhete As Decimal = 0 '--numeric(12,2),
    Public Property VlComissaoVenda As Decimal = 0 '--numeric(12,2),
    Public Property TxAcumulado As Decimal = 0 '--numeric(5,2),
    Public Property TxRateio As Decimal = 0 '--numeric(5,2)
    Public Property VlGarantido As Decimal = 0

    'resultados
    Public Property Extracoes As String = ""
    Public Property ResultadoCompleto As String = ""
    Public Property Resultado As String = ""
    Public Property StatusResultado As ENStatusResultado = ENStatusResultado.AConfirmar
    Public Property DataResultado As Date
    Public Property ObservacaoResultado As String = ""


    'ordem
    Public Property Ordem As String = ""
    Public Property TelaCheia As Boolean = False

End Class

''' <summary>
''' Pairs a record id with the requested status and the acting user's id.
''' </summary>
Public Class MudancaStatusBolaoDezena

    Public Property BolaoDezenaId As Long
    Public Property NovoStatus As BolaoDezena.ENStatus
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Unlike the initialized strings in BolaoDezena, Historico has no initializer and starts as
    ''' Nothing.
    ''' </summary>
    Public Property Historico As String '--text

End Class

''' <summary>
''' Leaves out Extracoes and ResultadoCompleto from BolaoDezena and adds PracaRifaNome and
''' PracaRifaOrdem. Those two added strings start as Nothing.
''' </summary>
Public Class BolaoDezenaInfo

    Public Property BolaoDezenaId As Long
    Public Property Titulo As String = ""
    Public Property SubTitulo As String = ""
    Public Property Icone As String = ""
    Public Property PracaRifaId As Integer = 0
    Public Property RegulamentoId As Integer = 0
    Public Property QtDezenas As Integer = 0
    Public Property DataSorteio As Date
    Public Property OffSetDisponibilidade As Integer

    Public Property Status As BolaoDezena.ENStatus = BolaoDezena.ENStatus.Aberto
    Public Property DataStatus As Date
    Public Property HistoricoStatus As String = ""
    Public Property Disponibilidade As BolaoDezena.ENDisponibilidade
    Public Property TStamp() As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String = ""

    'cotas
    Public Property VlBilhete As Decimal = 0
    Public Property VlComissaoVenda As Decimal = 0
    Public Property TxAcumulado As Decimal = 0
    Public Property TxRateio As Decimal = 0
    Public Property VlGarantido As Decimal = 0

    'resultados
    Public Property Resultado As String = ""
    Public Property StatusResultado As BolaoDezena.ENStatusResultado = BolaoDezena.ENStatusResultado.AConfirmar
    Public Property DataResultado As Date
    Public Property ObservacaoResultado As String = ""

    'ordem
    Public Property Ordem As String = ""
    Public Property TelaCheia As Boolean = False

    Public Property PracaRifaNome As String
    Public Property PracaRifaOrdem As String

    ''' <summary>
    ''' This value is recomputed on every read by passing DataSorteio to Utils.DateServer2Local,
    ''' with no backing field, so it tracks later changes to DataSorteio. JsonIgnore keeps Json.NET
    ''' from writing it, so only DataSorteio appears in JSON.
    ''' </summary>
    <JsonIgnore()> ReadOnly Property DataSorteioL As Date
        Get
            Return Utils.DateServer2Local(DataSorteio)
        End Get
    End Property

End Class

''' <summary>
''' Uses the same result properties, types and defaults as BolaoDezena, with StatusResultado
''' starting at AConfirmar (0).
''' </summary>
Public Class BolaoDezenaResultado

    'resultados
    Public Property ResultadoCompleto As String = ""
    Public Property Extracoes As String = ""
    Public Property Resultado As String = ""
    Public Property StatusResultado As BolaoDezena.ENStatusResultado = BolaoDezena.ENStatusResultado.AConfirmar
    Public Property DataResultado As Date
    Public Property ObservacaoResultado As String = ""

End Class

''' <summary>
''' Has the same shape as MudancaStatusBolaoDezena without NovoStatus, and Historico again starts as
''' Nothing.
''' </summary>
Public Class FinalizarBolaoDezena

    Public Property BolaoDezenaId As Long
    Public Property UsuarioId As Integer
    Public Property Historico As String '--text

End Class
