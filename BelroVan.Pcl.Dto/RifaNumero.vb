''' <summary>
''' Declares no members other than the nested ENStatus enumeration, which has three status values.
''' </summary>
Public Class RifaNumero

    Enum ENStatus
        Disponivel
        Utilizado
        Ambos
    End Enum

End Class
