''' <summary>
''' Nests a status enum with two values, Valido and Cancelado.
''' </summary>
Public Class DepositoFantasy
    Enum ENStatus
        Valido
        Cancelado
    End Enum
End Class
