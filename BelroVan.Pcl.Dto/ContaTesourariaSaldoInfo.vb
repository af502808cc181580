''' <summary>
''' Balance row with a Decimal VlSaldo. Lancamentos is never created here, so it stays Nothing until
''' assigned.
''' </summary>
Public Class ContaTesourariaSaldoInfo
    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property VlSaldo As Decimal
    Public Property Lancamentos As List(Of LancamentoTesourariaInfo)
End Class
