''' <summary>
''' Only nests ENStatus, with the values Valido (0) and Cancelado (1).
''' </summary>
Public Class DepositoCliente

    Public Enum ENStatus
        Valido
        Cancelado
    End Enum

End Class
