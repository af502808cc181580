''' <summary>
''' Pairs a long id and an emission time with a Slip.
''' </summary>
Public Class DepositoFantasyResp
    Property DepositoFantasyId As Long
    Property Emissao As DateTime
    Property Slip As Slip
End Class
