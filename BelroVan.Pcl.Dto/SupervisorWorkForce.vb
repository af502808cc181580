''' <summary>
''' Extends SupervisorBaseWorkForce with a SupervisoresSupervisores list, which starts as Nothing.
''' </summary>
Public Class SupervisorWorkForce
    Inherits SupervisorBaseWorkForce
    Public Property SupervisoresSupervisores As List(Of SupervisorSupervisorWorkForce)
End Class
