''' <summary>
''' Authentication request carrying the OS id and version, app id, token and version, the login, two
''' password fields (Senha marked obsolete) and a UTC offset.
''' </summary>
Public Class AuthReq

    Public Property SOId As Sessao.ENSO = Sessao.ENSO.NaoDef
    Public Property SOVersao As String = ""
    Public Property AppId As String = ""
    Public Property AppToken As String = ""
    Public Property AppVersao As String = ""
    Public Property Login As String = ""
    <Obsolete("senha antiga")>
    Public Property Senha As String = ""
    Public Property Senha2 As String = ""
    Public Property UtcOffSetS As Integer = 0

End Class
