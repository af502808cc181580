''' <summary>
''' Plain data classes for supervisors and their links to roteiros, with no behaviour. Supervisor
''' owns the ENPerfil enum, which SupervisorInfo reuses for its own Perfil. Supervisor also holds
''' its roteiros as a list of RoteiroInfo from DtoRoteiro.vb. SupervisorRoteiro and
''' SupervisorRoteiroInfo each pair a SupervisorId with a RoteiroId.
''' </summary>
Public Class Supervisor

    ''' <summary>
    ''' The explicit values keep each member's integer value stable even if the members are
    ''' reordered.
    ''' </summary>
    Public Enum ENPerfil
        Leitura = 0
        Supervisao = 1
    End Enum

    Public Property SupervisorId As Integer

    Public Property Ativo As Boolean

    Public Property ContaTesourariaId As Integer

    Public Property Geral As Boolean

    Public Property Alteracao As Date

    Public Property TStamp() As Byte()

    Public Property Observacao As String

    Public Property Perfil As ENPerfil = ENPerfil.Leitura

    Public Property VlLimiteSangria As Decimal

    Public Property DetalhaLocalizacaoPC As Boolean = False

    ''' <summary>
    ''' This list is not initialised, so it is Nothing until assigned, and callers must check it
    ''' before iterating.
    ''' </summary>
    Public Property Roteiros As List(Of RoteiroInfo)

    Public Property ContaTesourariaVinculadaId As Integer

    Public Property OperadoraId As Integer

End Class
Public Class SupervisorInfo

    Public Property SupervisorId As Integer

    Public Property Ativo As Boolean

    Public Property Nome As String

    Public Property ContaTesourariaId As Integer

    Public Property ContaTesourariaNome As String

    Public Property Geral As Boolean

    ''' <summary>
    ''' Uses the same default as Supervisor.Perfil, so both start at Leitura when unset.
    ''' </summary>
    Public Property Perfil As Supervisor.ENPerfil = Supervisor.ENPerfil.Leitura

    Public Property OperadoraId As Integer

    Public Property OperadoraNome As String

End Class

Public Class SupervisorRoteiro

    Public Property SupervisorId As Integer

    Public Property RoteiroId As Integer

    Public Property Ativo As Boolean

    Public Property Alteracao As Date

    Public Property TStamp() As Byte()

    Public Property Observacao As String

End Class

Public Class SupervisorRoteiroInfo

    Public Property SupervisorId As Integer

    Public Property RoteiroId As Integer

    Public Property Ativo As Boolean

    Public Property SupervisorNome As String

    Public Property RoteiroNome As String

End Class
