''' <summary>
''' Nests a three-value status enum: Valido, Cancelado and Pendente.
''' </summary>
Public Class SaqueFantasy
    Enum ENStatus
        Valido
        Cancelado
        Pendente
    End Enum
End Class
