Imports BelroVan.Pcl.Dto.Agencia
Imports BelroVan.Pcl.Dto.Agencia.ENClasse
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Full view of one agency: limits, balances, pending totals, and its settlements, agreements
''' and pending collections, plus address, phones, agents and materials. Several of these values
''' repeat fields of AgenciaBaseWorkForceII, so a change to one shape usually needs the same
''' change in the other.
''' </summary>
Public Class AgenciaDetalhe

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única agência em operações realizadas sobre a mesma.</summary>
    Public Property AgenciaId As Int32

    ''' <summary>Obtém ou define um valor para designar a identificação de uma agência.</summary>
    Public Property Nome As String

    ''' <summary>Obtém ou define uma regra de negócio que estabelece limite operacional de uso da agência.</summary>
    Public Property Classe As ENClasse

    ''' <summary>Obtém ou define um valor para representar o limite da agência.</summary>
    Public Property VlLimite As Decimal

    ''' <summary>Obtém ou define um valor para representar o limite extra da agência.</summary>
    Public Property VlLimiteExtra As Decimal

    ''' <summary>Obtém ou define um valor que representa o saldo em aberto da subconta da agência.</summary>
    Public Property VlSaldoVinculado As Decimal

    ''' <summary> Obtém ou define um valor respresentando uma parcela do determinado saldo que se destina à operação da agência.</summary>
    Public Property VlSaldo As Decimal


    ''' <summary> Obtém ou define um valor respresentando o total disponível operacional da agência.</summary>
    Public Property VlDisponivel As Decimal

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única conta tesouraria nas operações realizadas sobre a mesma.</summary>
    Public Property ContaTesourariaId As Int32

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única conta tesouraria vinculada nas operações realizadas sobre a mesma.</summary>
    Public Property ContaTesourariaVinculadaId As Int32

    ''' <summary>Obtém ou define um valor para representar o valor total a pagar referente ao somatório das apostas premiadas.</summary>
    Public Property VlPagamentoApostaPendente As Decimal

    ''' <summary>Obtém ou define um valor para representar o valor total a receber informado nas prestação de contas por parte da agência.</summary>
    Public Property VlPrestacaoContasPendente As Decimal

    ''' <summary>Obtém ou define um valor para representar o valor total a receber da comissão informado.</summary>
    Public Property VlPrestacaoContasPendenteComissao As Decimal

    ''' <summary>Obtém ou define um valor para representar o valor total a receber de outros informações.</summary>
    Public Property VlPrestacaoContasPendenteOutros As Decimal

    ''' <summary>Obtém ou define um conjunto de AgenciaDetalhePrestacaoContas pelo qual pode-se identificar todas as prestações de contas associadas a esta agência.</summary>
    Public Property PrestacoesContas As List(Of AgenciaDetalhePrestacaoContas)


    ''' <summary>Obtém ou define um conjunto de Acordos da agência</summary>
    Public Property Acordos As List(Of AgenciaDetalheAcordo)

    ''' <summary>Obtém ou define um conjunto de PrestacaoContasDetalheApanhaInfo pelo qual pode-se identificar todas as apanhas associadas a esta agência.</summary>
    Public Property ApanhasPendentes As List(Of PrestacaoContasDetalheApanhaInfo)

    ''' <summary>
    ''' The address fields start as empty strings, so reading them on a new instance never
    ''' yields Nothing unless a caller assigns it.
    ''' </summary>
    Public Property CepId As String = ""

    Public Property Bairro As String = ""

    Public Property TipoLogradouro As String = ""

    Public Property Logradouro As String = ""

    Public Property Numero As String = ""

    Public Property Complemento As String = ""

    Public Property PontoReferencia As String = ""

    ''' <summary>
    ''' Unlike the other address fields, this has no default and stays Nothing until set.
    ''' </summary>
    Public Property MunicipioNome As String

    Public Property EstadoId As String = ""


    ''' <summary>
    ''' None of these lists is created here. Each stays Nothing until assigned, so check before
    ''' iterating or adding.
    ''' </summary>
    Public Property Telefones As List(Of Telefone)

    Public Property Agentes As List(Of AgenteWorkForceII)

    Public Property Materiais As List(Of AlmoxarifadoMaterial)

    Public Property PadraoAgente As PadraoAgente

    ''' <summary>
    ''' No default here, unlike TagPublico in AgenciaBaseWorkForceII, which starts as an empty
    ''' string.
    ''' </summary>
    Public Property TagPublico As String

    Public Property SubCentroCustoId As Int32

    Public Property CentroCustoId As Int32

End Class
