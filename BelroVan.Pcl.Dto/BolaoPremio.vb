''' <summary>
''' Names a prize with Percentual and Valor decimals, both defaulting to zero.
''' </summary>
Public Class BolaoPremio

    Public Property Premio As String = ""
    Public Property Percentual As Decimal = 0
    Public Property Valor As Decimal = 0

End Class
