''' <summary>
''' Names the treasurer, supervisor, their two treasury accounts and a date range, matching the
''' identifying fields of BorderoSupervisor.
''' </summary>
Public Class BorderoSupervisorRascunhoReq
    Public Property TesoureiroId As Int32
    Public Property ContaTesourariaIdCaixa As Int32
    Public Property SupervisorId As Int32
    Public Property ContaTesourariaIdSupervisor As Int32
    Public Property DataInicial As Date
    Public Property DataFinal As Date
End Class
