''' <summary>
''' Reduced Operador view with only Id and name, both defaulting to empty strings.
''' </summary>
Public Class OperadorInfo
    Public Property OperadorId As String = ""
    Public Property Nome As String = ""
End Class
