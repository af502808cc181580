''' <summary>
''' One row of a supervisor's treasury position: their own account's balance and sangria limit,
''' plus the balance of the linked account.
''' </summary>
Public Class PosicaoTesourariaSupervisorInfo
    Public Property SupervisorId As Integer
    Public Property Ativo As Boolean
    Public Property Nome As String
    Public Property Geral As Boolean
    Public Property ContaTesourariaId As Integer
    Public Property ContaTesourariaNome As String
    Public Property GrupoContaTesourariaId As Integer
    Public Property GrupoContaTesourariaNome As String
    Public Property VlSaldoConta As Decimal
    Public Property VlLimiteSangria As Decimal
    Public Property ContaTesourariaVinculadaId As Integer
    Public Property ContaVinculadaNome As String
    Public Property VlSaldoVinculada As Decimal
End Class
