''' <summary>
''' Returns SaqueClienteId, its Emissao date, a Finalizado flag and a Slip.
''' </summary>
Public Class SaqueClienteResp
    Public Property SaqueClienteId As Long
    Public Property Emissao As Date
    Public Property Finalizado As Boolean
    Public Property Slip As Slip
End Class
