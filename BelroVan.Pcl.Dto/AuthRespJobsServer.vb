''' <summary>
''' Extends the shared authentication response fields with a Sessao for this server.
''' </summary>
Public Class AuthRespJobsServer
    Inherits AuthRespBase
    Public Property Sessao As Sessao

End Class
