''' <summary>
''' Only nests ENStatus, with the values Valido (0), Cancelado (1) and Pendente (2).
''' </summary>
Public Class SaqueCliente
    Public Enum ENStatus
        Valido
        Cancelado
        Pendente
    End Enum
End Class
