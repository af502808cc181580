''' <summary>
''' Date range given by Inicio and Final, both Date.MinValue until set.
''' </summary>
Public Class Periodo

    Public Property Inicio As Date
    Public Property Final As Date

End Class
