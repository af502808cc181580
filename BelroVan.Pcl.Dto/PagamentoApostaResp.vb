''' <summary>
''' Answers a bet payment with the payment's identifier and its emission time.
''' </summary>
Public Class PagamentoApostaResp
    Public Property PagamentoApostaId As Long
    Public Property Emissao As DateTime
End Class
