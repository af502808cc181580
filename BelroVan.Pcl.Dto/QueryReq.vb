''' <summary>
''' Carries a query's filter text, sort order and timestamp, all defaulting to empty strings.
''' </summary>
Public Class QueryReq
    Public Property Where As String = ""
    Public Property Order As String = ""
    Public Property TStamp As String = ""
End Class
