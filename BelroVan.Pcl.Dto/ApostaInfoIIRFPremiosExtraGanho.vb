''' <summary>
''' Pairs a number string with the extra prize value recorded for it.
''' </summary>
Public Class ApostaInfoIIRFPremiosExtraGanho

    Public Property Numero As String

    Public Property VlPremio As Decimal

End Class
