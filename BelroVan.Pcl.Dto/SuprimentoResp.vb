''' <summary>
''' Returns the new Long id, the emission time and a Slip object.
''' </summary>
Public Class SuprimentoResp
    Public Property SuprimentoId As Long
    Public Property Emissao As DateTime
    Public Property Slip As Slip
End Class
