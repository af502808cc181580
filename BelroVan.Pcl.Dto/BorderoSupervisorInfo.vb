''' <summary>
''' Flattened summary of a supervisor bordero that repeats the BorderoSupervisor header and totals.
''' It adds display names for the treasurer, the supervisor and the supervisor's account. It leaves
''' out the caixa account, stamp, notes and detail lines.
''' </summary>
Public Class BorderoSupervisorInfo

    Public Property BorderoSupervisorId As Long
    Public Property TesoureiroId As Integer
    Public Property SupervisorId As Integer
    Public Property ContaTesourariaIdSupervisor As Integer
    Public Property Emissao As DateTime
    ''' <summary>
    ''' Reuses BorderoSupervisor.ENStatus and its Executado default, so both classes read the same
    ''' status values.
    ''' </summary>
    Public Property Status As BorderoSupervisor.ENStatus = BorderoSupervisor.ENStatus.Executado
    Public Property TesoureiroNome As String
    Public Property SupervisorNome As String
    Public Property ContaTesourariaNomeSupervisor As String
    Public Property DataInicial As Date
    Public Property DataFinal As Date
    Public Property DataContabil As Date
    Public Property VlSaldoConta As Decimal
    Public Property VlDebitoConferido As Decimal
    Public Property VlCreditoConferido As Decimal
    Public Property VlSaldoConferido As Decimal
    Public Property VlDebitoPendente As Decimal
    Public Property VlCreditoPendente As Decimal
    Public Property VlSaldoPendente As Decimal
    Public Property VlSuprimento As Decimal
    Public Property VlRetirada As Decimal
    Public Property VlSaldoFinal As Decimal

    Public Property OperadoraId As Int32

End Class
