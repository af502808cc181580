''' <summary>
''' Holds only the ENStatus enum, where Valido is 0 and Cancelado is 1.
''' </summary>
Public Class Suprimento
    Public Enum ENStatus As Integer
        Valido
        Cancelado
    End Enum

End Class
