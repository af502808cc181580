''' <summary>
''' Recorded ping with id, time, user, DispositivoId and Localizacao. Its Data has no default,
''' unlike the log requests.
''' </summary>
Public Class Ping

    Public Property PingId As Long
    Public Property Data As Date
    Public Property UsuarioId As Integer
    Public Property DispositivoId As String = ""
    Public Property Localizacao As Localizacao

End Class
