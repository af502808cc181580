''' <summary>
''' Adds a Sessao and two connection strings, both starting empty rather than Nothing, to
''' AuthRespBase.
''' </summary>
Public Class AuthRespBackOffice
    Inherits AuthRespBase

    Property Sessao As Sessao

    Property StrConnBdMain As String = ""
    Property StrConnBdSecondary As String = ""

End Class
