' Holds one log entry: its text and tag plus the operating system, app, login, user, location,
' error and bag data it came with.
Imports System.ComponentModel.DataAnnotations

Public Class LogInfo
    Public Property LogId As Long
    ''' <summary>
    ''' Defaults to the local time at which the object is constructed.
    ''' </summary>
    Public Property Data As DateTime = DateTime.Now
    Public Property Log As String = ""
    Public Property Tag As String = ""
    Public Property SOId As Sessao.ENSO = Sessao.ENSO.NaoDef
    Public Property SOVersao As String = ""
    Public Property AppToken As String = ""
    Public Property AppId As String = ""
    Public Property AppVersao As String = ""
    Public Property LoginId As String = ""
    Public Property UsuarioId As Integer = 0
    ''' <summary>
    ''' This and the three properties after it have no initializer, so they start as Nothing, unlike
    ''' the empty-string defaults above.
    ''' </summary>
    Public Property UsuarioNome As String
    Public Property Localizacao As Localizacao
    Public Property Erro As String
    Public Property Bags As String
End Class
