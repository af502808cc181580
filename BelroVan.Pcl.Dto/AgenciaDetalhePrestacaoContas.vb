Imports BelroVan.Pcl.Dto.PrestacaoContas

''' <summary> Representa as informações da prestação de contas de uma agência.</summary>
Partial Public Class AgenciaDetalhePrestacaoContas

    ''' <summary>
    ''' Sets nothing. Amounts start at zero and dates at Date.MinValue, so an unset date reads
    ''' as Date.MinValue rather than as missing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary> Obtém ou define um valor respresentando o identificador da prestação de contas.</summary>
    Public Property PrestacaoContasId As PrestacaoContas.ENIdentificador

    ''' <summary> Obtém ou define um número de tamanho muito grande gerado para cada aposta.</summary>
    Public Property AgenciaId As Integer

    ''' <summary> Obtém ou define um valor que ajuda a agência a identificar o período em que ocorreu uma movimentação.</summary>
    Public Property Sequencia As Integer

    ''' <summary> Obtém ou define um valor respresentando a data com horas e minutos no qual um usuário requisitou uma venda ou pagamento no sistema.</summary>
    Public Property CriadaData As Date

    ''' <summary> Obtém ou define um valor representando a data com horas, miniutos e segundos em que foi fechada.</summary>
    Public Property FechadaData As Date

    ''' <summary> Obtém ou define um valor representando a data com horas, miniutos e segundos em que foi transmitida.</summary>
    Public Property TransmitidaData As Date

    ''' <summary> Obtém ou define um valor representando a data com horas e minutos em que foi finalizada.</summary>
    Public Property FinalizadaData As Date

    ''' <summary> Obtém ou define um valor que indica em que estado se encontra a prestação de contas.</summary>
    Public Property Situacao As PrestacaoContas.ENSituacao

    ''' <summary> Obtém ou define um valor para diferenciar operações de prestações de contas similares finalizadas em um dispositivo móvel (Interno e TeleSena).</summary>
    Public Property TipoPrestacao As PrestacaoContas.ENTipoPrestacao

    ''' <summary> Obtém ou define um valor monetário com seus centavos, atribuido pelo agente no dispositivo móvel para representar o valor que a agência deve ao banco.</summary>
    Public Property VlDeposito As Decimal

    ''' <summary> Obtém ou define um valor monetário com seus centavos, para representar uma informação descritiva de uma comissão realizada por alguma aplicação.</summary>
    Public Property VlComissao As Decimal

    ''' <summary> Obtém dinamicamente um valor representando a operação dos demais créditos e débitos não exprimidos por esta classe.</summary>
    Public ReadOnly Property VlOutros As Decimal
        Get
            ' Computed on every read and never stored. For example, VlCreditos 150.00 and
            ' VlDebitos 40.00 give 110.00. The result is negative when debits exceed credits.
            ' It has no setter, so it changes only through VlCreditos and VlDebitos.
            Return Me.VlCreditos - Me.VlDebitos
        End Get
    End Property

    ''' <summary>Obtém ou define um valor monetário com seus centavos, atribuido pela agência que ela transferiu para uma conta bancária.</summary>
    Public Property VlTransferido As Decimal

    ''' <summary>Obtém ou define um valor para representar o somatório dos créditos excetuando os valores relativos a:<ul><item>Valores somados no momento da criação (VenCAdicional, VlCotaProgressista);</item><item>Depósito e comissão.</item></ul></summary>
    Public Property VlCreditos As Decimal

    ''' <summary>Obtém ou define um valor para representar o somatório dos débitos excetuando os valores relativos a:<ul><item>Valores descontados no momento da criação (VlPagamentoPremio, VlChequeDevolvido, VlCotaDevolvida);</item><item>Depósito e comissão.</item></ul></summary>
    Public Property VlDebitos As Decimal

    ''' <summary>
    ''' Nullable: Nothing means no server-calculated value, which is distinct from a calculated
    ''' zero.
    ''' </summary>
    Public Property VlCalculadoServidor As Decimal?

    ''' <summary>
    ''' Justificativa and Observacao have no default and stay Nothing until set.
    ''' </summary>
    Public Property Justificativa As String

    Public Property Observacao As String

    Public Property CentroCustoId As Integer

End Class
