''' <summary>
''' Plain holder of a Long, a status that starts as Fechado, and two Decimal values.
''' </summary>
Public Class BolaoDezenaAtualizacaoWorkForce
    Public Property Bi As Long
    Public Property St As BolaoDezena.ENStatus = BolaoDezena.ENStatus.Fechado
    Public Property VlG As Decimal
    Public Property VlP As Decimal
End Class
