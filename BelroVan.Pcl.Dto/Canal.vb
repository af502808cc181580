''' <summary>
''' Wraps a six-member enum whose members get values 0 through 5.
''' </summary>
Public Class Canal
    
    Public Enum ENNivel
        Geral
        Regional
        Localidade
        Roteiro
        Agencia
        Agente
    End Enum

End Class
