''' <summary>
''' Combines a token's id, app id and status with the linked app's name, status and version strings,
''' using both nested ENStatus enums.
''' </summary>
Public Class AppTokenInfo
    Public Property AppToken As String = ""
    Public Property AppId As String
    Public Property Status As AppToken.ENStatus
    Public Property AppNome As String = ""
    Public Property AppStatus As App.ENStatus
    Public Property AppVersaoMinima As String = ""
    Public Property AppVersaoAtual As String = ""
End Class
