''' <summary>
''' Pairs a Date TStamp and a supervisor list with an Integer ProximoOffSet.
''' </summary>
Public Class SupervisoresBaseWorkForce
    Public Property TStamp As Date
    Public Property Supervisores As List(Of SupervisorBaseWorkForce)
    Public Property ProximoOffSet As Integer
End Class
