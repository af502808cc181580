''' <summary>
''' Holds a list of BolaoDezenaWorkForce with an Integer NextOffSet and a TStamp string that starts
''' empty rather than Nothing.
''' </summary>
Public Class BolaoDezenasWorkForce
    Public Property BolaoDezenas As List(Of BolaoDezenaWorkForce)
    Public Property NextOffSet As Integer
    Public Property TStamp As String = ""
End Class
