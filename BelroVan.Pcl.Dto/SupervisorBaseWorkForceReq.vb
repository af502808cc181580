''' <summary>
''' Request with a Date TStamp and an Integer OffSet, both starting at their type defaults.
''' </summary>
Public Class SupervisorBaseWorkForceReq
    Public Property TStamp As Date
    Public Property OffSet As Integer
End Class
