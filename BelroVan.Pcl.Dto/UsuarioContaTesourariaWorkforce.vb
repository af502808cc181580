''' <summary>
''' Holds an Integer ContaTesourariaId and the strings Nome and Operacao, which start as Nothing.
''' </summary>
Public Class UsuarioContaTesourariaWorkforce
    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Operacao As String
End Class
