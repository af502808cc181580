''' <summary>
''' Returns the new DepositoClienteId, its Emissao date and a Slip, with no initialisation.
''' </summary>
Public Class DepositoClienteResp
    Public Property DepositoClienteId As Long
    Public Property Emissao As Date
    Public Property Slip As Slip
End Class
