''' <summary>
''' Geographic point as Latitude and Longitude doubles, both zero by default.
''' </summary>
Public Class Localizacao

    Public Property Latitude As Double
    Public Property Longitude As Double

End Class
