' Holds one agency's record as a plain data object: its key, flags, foreign ids, limit and rate
' amounts, per-game PracaExtracao ids and formal identity fields, plus nested enums for its
' options. Some properties have initializers, so a newly constructed instance is not all zeros.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class Agencia

    ''' <summary>
    ''' The DataAnnotations Key attribute marks AgenciaId as the identifying property for consumers
    ''' that read these attributes.
    ''' </summary>
    <Key>
    Public Property AgenciaId As Integer

    Public Property Nome As String

    Public Property Ativo As Boolean

    Public Property Alteracao As DateTime

    Public Property TStamp As Byte()

    Public Property Observacao As String

    Public Property RoteiroId As Integer

    Public Property PontoId As Integer

    Public Property PadraoComissaoId As Integer

    Public Property AtividadeId As Integer

    Public Property SubCentroCustoId As Integer

    Public Property RepresentanteId As Integer 'Representante Comercial

    ''' <summary>
    ''' Padrao is the enum's zero member, so this initializer equals the value an unset field would
    ''' hold anyway.
    ''' </summary>
    Public Property Classe As ENClasse = ENClasse.Padrao

    Public Property VlLimite As Decimal

    Public Property VlLimiteFixo As Decimal

    Public Property VlLimiteDinamico As Decimal

    Public Property VlLimiteExtra As Decimal

    Public Property TxReducaoLimite As Decimal

    Public Property VlLimiteOdd As Decimal

    Public Property ContaTesourariaId As Integer

    Public Property ContaTesourariaVinculadaId As Integer

    Public Property PadraoAgenteId As Integer

    Public Property VlReembolsoDados As Decimal

    Public Property TipoConexao As ENTipoConexao = ENTipoConexao.NaoInformada

    Public Property OperadoraConexao As ENOperadoraConexao = ENOperadoraConexao.NaoInformada

    Public Property PracaExtracaoSeninhaId As Integer

    Public Property PracaExtracaoQuininhaId As Integer

    Public Property PracaExtracaoKenoId As Integer

    Public Property PracaExtracaoQuinaSorteId As Integer

    Public Property PracaExtracaoSenaSorteId As Integer

    Public Property PracaExtracaoTimeCertoId As Integer

    Public Property EnderecoId As Integer

    ''' <summary>
    ''' Informal is not the zero member (Fisica is), so a new instance and a raw zero value give
    ''' different natures.
    ''' </summary>
    Public Property Natureza As ENNatureza = ENNatureza.Informal

    ''' <summary>
    ''' These four strings start empty rather than Nothing, while Nome and Observacao have no
    ''' initializer and start as Nothing.
    ''' </summary>
    Public Property CpfCnpj As String = ""

    Public Property NomeFormal As String = ""

    Public Property TagInterno As String = ""

    Public Property TagPublico As String = ""

    Public Property VlMaximoAposta As Decimal

    Public Property PracaExtracaoSuperRifaId As Integer

    Public Property PracaExtracaoLotinhaZenvivikId As Integer

    Public Property PracaExtracaoBingoId As Integer

    ''' <summary>
    ''' With no initializer this starts at NaoCancela, the zero member.
    ''' </summary>
    Public Property TipoCancelamentoAposta As ENTipoCancelamentoAposta

    Public Property VendaAtiva As Boolean

    Public Property UltimaVendaNegadaLimite As DateTime

    Public Property UltimaVendaAprovadaLimiteExtra As DateTime

    Public Property TipoPrestacaoContas As ENTipoPrestacaoContas

    Public Property TipoOperacao As ENTipoOperacao

    ''' <summary>
    ''' Members take implicit values 0 to 3 in declaration order, so reordering them changes any
    ''' stored or serialized number.
    ''' </summary>
    Public Enum ENClasse
        'VERDE : sem limite máximo de aposta. 
        'AMARELA: limite máximo de aposta com aviso na tela do vendedor. 
        'VERMELHO: limite máximo de aposta com aviso na tela do vendedor e pagamento de prêmio bloqueado
        Padrao
        Vermelho
        Amarelo
        Verde
    End Enum

    ''' <summary>
    ''' A nested enum declared without a modifier is Public in a VB class, which is why AgenciaInfo
    ''' can use Agencia.ENTipoPrestacaoContas and Agencia.ENTipoOperacao.
    ''' </summary>
    Enum ENTipoConexao
        NaoInformada
        ChipM2M
        Wifi
        Chip3G
    End Enum

    Enum ENOperadoraConexao
        NaoInformada
        Vivo
        Tim
        Claro
        Oi
        Net
        Outra
    End Enum

    Enum ENNatureza
        Fisica
        Juridica
        Informal
    End Enum

    Enum ENTipoCancelamentoAposta
        NaoCancela
        CancelaAte10
        CancelaAte50
        CancelaAte100
        CancelaAte500
        CancelaAte1000
        CancelaIlimitado
    End Enum

    Enum ENTipoPrestacaoContas
        Padrao
        Automatica
    End Enum

    Enum ENTipoOperacao
        Padrao
        BM
    End Enum


End Class
