''' <summary>
''' Describes an app by string id, name, minimum and current version strings, download URL, status,
''' byte-array stamp and change time. AppInfo and AppTokenInfo reuse its nested ENStatus.
''' </summary>
Public Class App
    Public Enum ENStatus As Integer
        ''' <summary>
        ''' Implicit numbering makes Inativo 0 and Ativo 1, so a new App's Status starts as Inativo.
        ''' </summary>
        Inativo
        Ativo
    End Enum
    Public Property AppId As String = ""
    Public Property Nome As String = ""
    Public Property VersaoMinima As String = ""
    Public Property VersaoAtual As String = ""
    Public Property Status As ENStatus
    Public Property UrlDownload As String = ""
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    ''' <summary>
    ''' Unlike the other strings in this class, Observacao has no initializer and starts as Nothing.
    ''' </summary>
    Public Property Observacao As String
End Class
