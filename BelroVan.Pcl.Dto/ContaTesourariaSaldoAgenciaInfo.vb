''' <summary>
''' Gathers one treasury account's balance figures for an agency in a flat record. It holds account,
''' agency and route ids with their names, balance and limit, a PrestacaoContas emission time and
''' Long id, and several pending or linked decimal amounts. It also holds the commission payment
''' setting.
''' </summary>
Public Class ContaTesourariaSaldoAgenciaInfo
    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property AgenciaId As Integer
    Public Property AgenciaNome As String
    Public Property RoteiroId As Integer
    Public Property RoteiroNome As String
    Public Property VlSaldo As Decimal
    Public Property VlLimite As Decimal
    ''' <summary>
    ''' This is a plain DateTime with no initializer, so when unset it holds DateTime.MinValue
    ''' rather than Nothing.
    ''' </summary>
    Public Property PrestacaoContasEmissao As DateTime
    Public Property PrestacaoContasId As Long
    Public Property VlPagamentoPendente As Decimal
    Public Property VlSaldoFinalPC As Decimal
    Public Property VlSaldoVinculado As Decimal
    Public Property VlPrestacaoContasPendente As Decimal
    Public Property VlPrestacaoContasPendenteComissao As Decimal
    Public Property VlPrestacaoContasPendenteOutros As Decimal
    Public Property PagamentoComissao As PadraoAgente.ENPagamentoComissao
End Class
