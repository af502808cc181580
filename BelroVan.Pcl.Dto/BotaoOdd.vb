''' <summary>
''' Links an integer Botao to an OddId, TipoEventoId and Titulo.
''' </summary>
Public Class BotaoOdd

    Public Property TipoEventoId As String
    Public Property Botao As Integer
    Public Property OddId As Long
    Public Property Titulo As String

End Class
