''' <summary>
''' Response pairing balance rows in Contas with a separate Lancamentos list.
''' </summary>
Public Class ContaTesourariaExtratoResp
    Public Property Contas As List(Of ContaTesourariaSaldoInfo)
    Public Property Lancamentos As List(Of LancamentoTesourariaInfo)
End Class
