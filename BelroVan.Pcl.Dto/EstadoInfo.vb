''' <summary>
''' Lighter holder repeating Estado's key fields, plus PaisNome as text.
''' </summary>
Public Class EstadoInfo
    Public Property EstadoId As String = ""
    Public Property Nome As String = ""
    Public Property PaisId As Integer
    Public Property PaisNome As String = ""
End Class
