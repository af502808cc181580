' Response fields shared by the four server-specific authentication responses that inherit them,
' covering session token, identity, inactive permissions, realtime keys and service URLs.
Imports System.Collections.Generic
Public Class AuthRespBase
    Public Property SessaoToken As String = ""
    ''' <summary>
    ''' Identidade, PermissoesInativas and the realtime keys have no initializer, so they stay
    ''' Nothing until they are assigned.
    ''' </summary>
    Public Property Identidade As Identidade
    Public Property PermissoesInativas As List(Of String)
    Public Property Mensagem As String = ""
    Public Property DataAuth As DateTime
    Public Property RealtimePublishKey As String
    Public Property RealtimeSubscribeKey As String
    Public Property Secure As Boolean
    Public Property UtcOffSetS As Integer = 0
    Public Property PubServerUrl As String = ""

    Public Property ApiResourceUrl As String = ""
    Public Property NovaVersaoMensagem As String = ""
    Public Property NovaVersaoUrl As String = ""

End Class
