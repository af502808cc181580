''' <summary>
''' Holds a subset of App's fields, leaving out the download URL, stamp, change time and
''' observation.
''' </summary>
Public Class AppInfo
    Public Property AppId As String = ""
    Public Property Nome As String = ""
    Public Property Status As App.ENStatus
    Public Property VersaoMinima As String = ""
    Public Property VersaoAtual As String = ""
End Class
