''' <summary>
''' Holds one SupervisorWorkForce instance, which stays Nothing until assigned.
''' </summary>
Public Class ConfigsWorkForceSupervisorIII
    Public Property Supervisor As SupervisorWorkForce
End Class
