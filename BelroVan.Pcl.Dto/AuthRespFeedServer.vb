''' <summary>
''' Extends the shared authentication response with a Sessao and two connection strings.
''' </summary>
Public Class AuthRespFeedServer
    Inherits AuthRespBase
    Public Property Sessao As Sessao
    Public Property StrConnBdMain As String = ""
    Public Property StrConnBdSecondary As String = ""
End Class
