''' <summary>
''' Returns the SaqueFantasy id, its issue time, a finished flag and a Slip.
''' </summary>
Public Class SaqueFantasyResp

    Public Property SaqueFantasyId As Long
    Public Property Emissao As DateTime
    Public Property Finalizado As Boolean
    Public Property Slip As Slip


End Class
