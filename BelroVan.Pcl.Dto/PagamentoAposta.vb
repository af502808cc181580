''' <summary>
''' Holds the enums for a bet payment's kind (prize or refund) and validity.
''' </summary>
Public Class PagamentoAposta

    Public Enum ENTipo
        Premio = 0
        Devolucao = 1
    End Enum

    Public Enum ENStatus
        Cancelado = 0
        Valido = 1
    End Enum

End Class
