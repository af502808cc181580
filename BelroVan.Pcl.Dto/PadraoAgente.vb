' Holds one default profile of agent settings as a plain data object whose only behavior is its
' constructor: betting and prize limits, commission and prize-payment modes, per-game scale tables
' with their slip messages, and permission flags and amount bounds for deposits, withdrawals and
' several product groups. The constructor explicitly seeds many flags, strings and enums, and
' everything it leaves alone keeps the language default: Nothing for strings and table objects,
' zero for numbers, False for booleans, and the zero member for enums. The nested enums supply the
' allowed values for the enum-typed properties.
Imports System.ComponentModel.DataAnnotations


Public Class PadraoAgente

    ''' <summary>
    ''' Sets defaults in one place so every new instance starts with the same state; some of these
    ''' assignments repeat what the language would give anyway, while others deliberately pick
    ''' non-zero enum members or True flags.
    ''' </summary>
    Public Sub New()
        ' Redundant with the Boolean default of False, but makes the starting state explicit
        ' alongside the other flags.
        Permitido = False
        Aparencia = ENAparencia.Padrao
        PagamentoComissao = ENPagamentoComissao.Imediata
        ' NivelAgente has value 1, so a new profile differs from an uninitialized field, which
        ' would read as Nenhum (0).
        CadastroCliente = ENCadastroCliente.NivelAgente
        ' DaMesmaAgencia is value 3; without this line the property would fall back to Nenhum (0).
        PagamentoPremio = ENPagamentoPremio.DaMesmaAgencia
        PrazoPremio = 0
        PermitidoAV = False
        ' These strings start as empty rather than Nothing, so callers can concatenate or compare
        ' them without a null check; strings not listed here, such as Nome, Observacao or
        ' MensagemSlipAV, still start as Nothing.
        UrlConsultaApostaAV = ""
        VlApostaAConfirmar = 0
        UrlConsultaAposta = ""
        PermitidoRifa = False
        MensagemSlipRF = ""
        UrlConsultaApostaRF = ""
        PermitidoBolao = False
        MensagemSlipBO = ""
        UrlConsultaApostaBO = ""
        PermitidoRaspadinha = False
        ' SlipImpressora and SlipCompartilhar are the only flags the constructor turns on; every
        ' other boolean starts False.
        SlipImpressora = True
        SlipCompartilhar = True
        SigaMeTelegram = False
        SigaMeSms = False
        PermitidoDepositoCliente = False
        PermitidoSaqueCliente = False
        PermitidoRegistroCliente = False
        PermitidoDepositoFantasy = False
        PermitidoSaqueFantasy = False
        PermitidoBD = False
        MensagemSlipBD = ""
        UrlConsultaApostaBD = ""
        PermitidoTerceiros = False
        ' TabelaTerceiros is a String, unlike the other Tabela properties, which are object types,
        ' so it alone can be given an empty default here.
        TabelaTerceiros = ""
    End Sub

    ''' <summary>
    ''' PadraoAgenteId - .
    ''' </summary>
    ''' <returns>PadraoAgenteId.</returns>
    Public Property PadraoAgenteId As Integer

    ''' <summary>
    ''' Nome - .
    ''' </summary>
    ''' <returns>Nome.</returns>
    Public Property Nome As [String]

    ''' <summary>
    ''' Ativo - .
    ''' </summary>
    ''' <returns>Ativo.</returns>
    Public Property Ativo As [Boolean]

    ''' <summary>
    ''' Alteracao - .
    ''' </summary>
    ''' <returns>Alteracao.</returns>
    Public Property Alteracao As DateTime

    ''' <summary>
    ''' TStamp - .
    ''' </summary>
    ''' <returns>TStamp.</returns>
    Public Property TStamp As Byte()

    ''' <summary>
    ''' Observacao - .
    ''' </summary>
    ''' <returns>Observacao.</returns>
    Public Property Observacao As [String]


    ''' <summary>
    ''' Permitido - .
    ''' </summary>
    ''' <returns>Permitido.</returns>
    Public Property Permitido As [Boolean]

    ''' <summary>
    ''' ValorMinimoAposta - .
    ''' </summary>
    ''' <returns>ValorMinimoAposta.</returns>
    Public Property VlMinimoAposta As Decimal

    ''' <summary>
    ''' ValorMaximoAposta - .
    ''' </summary>
    ''' <returns>ValorMaximoAposta.</returns>
    Public Property VlMaximoAposta As Decimal

    ''' <summary>
    ''' QuantidadeMinimaOdd
    ''' </summary>
    ''' <returns></returns>
    Public Property QtMinimaOdd As Integer

    ''' <summary>
    ''' QuantidadeMaximaOdd
    ''' </summary>
    ''' <returns></returns>
    Public Property QtMaximaOdd As Integer

    ''' <summary>
    ''' ValorMaximoPremio - .
    ''' </summary>
    ''' <returns>ValorMaximoPremio.</returns>
    Public Property VlMaximoPremio As Decimal

    ''' <summary>
    ''' ValorComissaoColocacao - .
    ''' </summary>
    ''' <returns>ValorComissaoColocacao.</returns>
    Public Property VlComissaoColocacao As Decimal

    ''' <summary>
    ''' TaxaComissaoColocacao - .
    ''' </summary>
    ''' <returns>TaxaComissaoColocacao.</returns>
    Public Property TxComissaoColocacao As Decimal

    ''' <summary>
    ''' Aparencia - .
    ''' </summary>
    ''' <returns>Aparencia.</returns>
    Public Property Aparencia As ENAparencia

    ''' <summary>
    ''' PagamentoComissao - .
    ''' </summary>
    ''' <returns>PagamentoComissao.</returns>
    Public Property PagamentoComissao As ENPagamentoComissao
    ''' <summary>
    ''' Not set by the constructor, so it is Nothing until assigned.
    ''' </summary>
    Public Property MensagemSlip As String

    ''' <summary>
    ''' Permissoes
    ''' </summary>
    ''' <returns></returns>
    Public Property CadastroCliente As ENCadastroCliente
    ''' <summary>
    ''' Not set by the constructor, so it starts False by language default.
    ''' </summary>
    Public Property QrCodeSlip As Boolean

    '''<summary>
    '''PagamentoPremio - .
    ''' </summary>
    ''' <returns>PagamentoPremio.</returns>
    Public Property PagamentoPremio As ENPagamentoPremio

    ''' <summary>
    ''' PrazoPremio- .
    ''' </summary>
    ''' <returns>PrazoPremio.</returns>
    Public Property PrazoPremio As Integer

    ''' <summary>
    ''' Tabelas de Escalas
    ''' </summary>
    ''' <returns></returns>
    Public Property TabelaSeninha As TabelaSeninha
    ''' <summary>
    ''' None of the scale-table objects is created by the constructor; each stays Nothing until
    ''' assigned, so code reading a table's members must check for Nothing first.
    ''' </summary>
    Public Property MensagemSlipSeninha As String
    Public Property TabelaQuininha As TabelaQuininha
    Public Property MensagemSlipQuininha As String
    Public Property TabelaKeno As TabelaKeno
    Public Property MensagemSlipKeno As String
    Public Property TabelaQuinaSorte As TabelaQuinaSorte
    Public Property MensagemSlipQuinaSorte As String
    Public Property TabelaSenaSorte As TabelaSenaSorte
    Public Property MensagemSlipSenaSorte As String
    Public Property TabelaTimeCerto As TabelaTimeCerto
    Public Property MensagemSlipTimeCerto As String
    Public Property TabelaBolaoDralero As TabelaBolaoDralero
    Public Property MensagemSlipBolaoDralero As String
    Public Property TabelaZoo As TabelaZoo
    Public Property MensagemSlipZoo As String
    ''' <summary>
    ''' Not set by the constructor, so it starts at zero.
    ''' </summary>
    Public Property ValidarPagamentoPremioAcimaDe As Decimal

    ''' <summary>
    ''' Avulso
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoAV As Boolean
    ''' <summary>
    ''' The AV limits start at zero, and the class stores whatever values are assigned without
    ''' relating the minimum to the maximum.
    ''' </summary>
    Public Property VlMinimoApostaAV As Decimal
    Public Property VlMaximoApostaAV As Decimal
    Public Property VlMaximoPremioAV As Decimal
    Public Property MensagemSlipAV As String
    Public Property UrlConsultaApostaAV As String
    ''' <summary>
    ''' Explicitly zeroed in the constructor, matching the Decimal default.
    ''' </summary>
    Public Property VlApostaAConfirmar As Decimal
    Public Property VlLimiteSuprimento As Decimal
    Public Property VlLimiteRetirada As Decimal
    ''' <summary>
    ''' Grouped with the AV settings but initialized to an empty string in the constructor, just
    ''' like UrlConsultaApostaAV.
    ''' </summary>
    Public Property UrlConsultaAposta As String

    ''' <summary>
    ''' Rifa
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoRifa As Boolean
    Public Property MensagemSlipRF As String
    Public Property UrlConsultaApostaRF As String

    ''' <summary>
    ''' Bolao
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoBolao As Boolean
    Public Property MensagemSlipBO As String
    Public Property UrlConsultaApostaBO As String

    ''' <summary>
    ''' Raspadinha
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoRaspadinha As Boolean

    ''' <summary>
    ''' SigaMe
    ''' </summary>
    ''' <returns></returns>
    Public Property SlipImpressora As Boolean
    Public Property SlipCompartilhar As Boolean
    Public Property SigaMeTelegram As Boolean
    Public Property SigaMeSms As Boolean
    ''' <summary>
    ''' Not set by the constructor, so it starts at zero.
    ''' </summary>
    Public Property SigaMeSmsCusto As Decimal


    ''' <summary>
    ''' Cliente
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoDepositoCliente As Boolean

    ''' <summary>
    ''' TaxaComissaoDepositoCliente
    ''' </summary>
    ''' <returns></returns>
    Public Property TxComissaoDepositoCliente As Decimal

    ''' <summary>
    ''' SaquePermitidoCliente
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoSaqueCliente As Boolean

    ''' <summary>
    ''' RegistroPermitidoCliente
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoRegistroCliente As Boolean

    ''' <summary>
    ''' Cliente - Validacoes de confirmacoes
    ''' </summary>
    ''' <returns></returns>
    Public Property VlDepositoClienteMinimo As Decimal
    ''' <summary>
    ''' These minimum and maximum pairs all start at zero, and nothing in this class links the two
    ''' members of a pair.
    ''' </summary>
    Public Property VlDepositoClienteMaximo As Decimal
    Public Property VlSaqueClienteMinimo As Decimal
    Public Property VlSaqueClienteMaximo As Decimal


    ''' <summary>
    ''' Fantasy
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoDepositoFantasy As Boolean

    ''' <summary>
    ''' TaxaComissaoDepositoFantasy
    ''' </summary>
    ''' <returns></returns>
    Public Property TxComissaoDepositoFantasy As Decimal

    ''' <summary>
    ''' SaquePermitidoFantasy
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoSaqueFantasy As Boolean

    ''' <summary>
    ''' Fantasy - Validacoes de confirmacoes
    ''' </summary>
    ''' <returns></returns>
    Public Property VlDepositoFantasyMinimo As Decimal
    ''' <summary>
    ''' Like the client bounds, the Fantasy deposit and withdrawal bounds start at zero and are
    ''' independent properties.
    ''' </summary>
    Public Property VlDepositoFantasyMaximo As Decimal
    Public Property VlSaqueFantasyMinimo As Decimal
    Public Property VlSaqueFantasyMaximo As Decimal

    ''' <summary>
    ''' BackDoor
    ''' </summary>
    ''' <returns></returns>
    Public Property PermitidoBD As Boolean
    Public Property MensagemSlipBD As String
    Public Property UrlConsultaApostaBD As String
    ''' <summary>
    ''' VlMinimoAcordo, VlMaximoAcordo and QtMaximaCarencia are not set by the constructor, so they
    ''' start at zero, unlike the PermitidoBD strings above, which are explicitly emptied.
    ''' </summary>
    Public Property VlMinimoAcordo As Decimal
    Public Property VlMaximoAcordo As Decimal
    Public Property QtMaximaCarencia As Integer


    ''' <summary>
    ''' Terceiros
    ''' </summary>
    ''' <returns></returns>
    Property PermitidoTerceiros As Boolean
    Public Property TabelaTerceiros As String

    ''' <summary>
    ''' Tabelas RifaDezena
    ''' </summary>
    ''' <returns></returns>
    Public Property TabelaRifaDezena As TabelaRifaDezena
    ''' <summary>
    ''' As with the earlier scale tables, these table objects and their messages are left at Nothing
    ''' by the constructor.
    ''' </summary>
    Public Property MensagemSlipRifaDezena As String
    Public Property TabelaLotinha As TabelaLotinha
    Public Property MensagemSlipLotinha As String
    Public Property TabelaRifaGrupo As TabelaRifaGrupo
    Public Property MensagemSlipRifaGrupo As String
    Public Property TabelaRifaCentena As TabelaRifaCentena
    Public Property MensagemSlipRifaCentena As String
    Public Property TabelaRifaMilhar As TabelaRifaMilhar
    Public Property MensagemSlipRifaMilhar As String
    Public Property TabelaSuperRifa As TabelaSuperRifa
    Public Property MensagemSlipSuperRifa As String
    Public Property TabelaLotinhaZenvivik As TabelaLotinhaZenvivik
    Public Property MensagemSlipLotinhaZenvivik As String
    Public Property TabelaBingo As TabelaBingo
    Public Property MensagemSlipBingo As String
    Public Property TabelaSuperMania As TabelaSuperMania
    Public Property MensagemSlipSuperMania As String
    ''' <summary>
    ''' Not set by the constructor, so it defaults to ShowDe, the member with value 0.
    ''' </summary>
    Public Property PadraoRifaZoo As ENPadraoRifaZoo

    Public Property Tag As String

#Region "ENUM"
    ''' <summary>
    ''' Enums are nested, so outside code refers to them as PadraoAgente.ENCadastroCliente and so
    ''' on; explicit values keep each member's number fixed even if members are reordered, and here
    ''' the numbers rise from agent level up to general level.
    ''' </summary>
    Public Enum ENCadastroCliente
        Nenhum = 0
        NivelAgente = 1
        NivelAgencia = 2
        NivelSubCentroCusto = 3
        NivelCentroCusto = 4
        NivelGeral = 5
    End Enum

    ''' <summary>
    ''' Padrao (0) is both what the constructor assigns and what an unassigned field would hold.
    ''' </summary>
    Public Enum ENAparencia
        Padrao = 0
        Verde = 1
    End Enum

    ''' <summary>
    ''' PadraoRifaZoo is never set by the constructor, so every new instance carries ShowDe.
    ''' </summary>
    Public Enum ENPadraoRifaZoo
        ShowDe = 0
        Zoo = 1
    End Enum

    ''' <summary>
    ''' Imediata is value 0, so the constructor's assignment matches the enum default.
    ''' </summary>
    Public Enum ENPagamentoComissao
        Imediata = 0
        Acumulada = 1
    End Enum

    ''' <summary>
    ''' Nenhum (0) is the value an unassigned field would hold, but the constructor replaces it with
    ''' DaMesmaAgencia (3).
    ''' </summary>
    Public Enum ENPagamentoPremio
        Nenhum = 0
        DoMesmoAgente = 1
        DeTodasAgencias = 2
        DaMesmaAgencia = 3
    End Enum

#End Region

End Class
