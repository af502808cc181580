''' <summary>
''' Holds an agency id, a user id, two new decimal values and an observation that starts as an empty
''' string.
''' </summary>
Public Class AlterarLimiteAgencia
    Public Property AgenciaId As Integer
    Public Property UsuarioId As Integer
    Public Property NovoValor As Decimal
    Public Property NovoValorExtra As Decimal
    Public Property Observacao As String = ""
End Class
