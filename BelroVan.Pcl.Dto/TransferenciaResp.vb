''' <summary>
''' Has the same shape as SuprimentoResp, but is keyed by a Long LancamentoTesourariaId.
''' </summary>
Public Class TransferenciaResp
    Public Property LancamentoTesourariaId As Long
    Public Property Emissao As DateTime
    Public Property Slip As Slip
End Class
