''' <summary>
''' Pairs a typed query result with a timestamp string that defaults to empty.
''' </summary>
Public Class QueryResp(Of T)
    Public Property TStamp As String = ""
    Public Property Result As T
End Class
