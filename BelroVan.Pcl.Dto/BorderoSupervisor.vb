''' <summary>
''' Carries one supervisor bordero: the treasurer and supervisor with their treasury accounts, the
''' covered date range and accounting date, a status, a byte-array stamp, a set of monetary totals
''' and the list of detail lines. It only holds data, so nothing here computes the totals or checks
''' them against each other or against Detalhes.
''' </summary>
Public Class BorderoSupervisor

    Public Enum ENStatus
        Cancelado
        Executado
    End Enum
    Public Property BorderoSupervisorId As Long
    Public Property TesoureiroId As Integer
    Public Property ContaTesourariaIdCaixa As Integer
    Public Property SupervisorId As Integer
    Public Property ContaTesourariaIdSupervisor As Integer
    Public Property Emissao As DateTime
    Public Property DataInicial As Date
    Public Property DataFinal As Date
    Public Property DataContabil As Date
    ''' <summary>
    ''' New instances start as Executado, and only an explicit assignment marks one Cancelado.
    ''' </summary>
    Public Property Status As ENStatus = ENStatus.Executado
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String
    Public Overridable Property VlSaldoConta As Decimal
    Public Overridable Property VlDebitoConferido As Decimal
    Public Overridable Property VlCreditoConferido As Decimal
    Public Overridable Property VlSaldoConferido As Decimal
    Public Overridable Property VlDebitoPendente As Decimal
    Public Overridable Property VlCreditoPendente As Decimal
    Public Overridable Property VlSaldoPendente As Decimal
    Public Overridable Property VlSuprimento As Decimal
    Public Overridable Property VlRetirada As Decimal
    Public Overridable Property VlSaldoFinal As Decimal
    Public Property Detalhes As List(Of BorderoSupervisorDetalhe)
End Class
