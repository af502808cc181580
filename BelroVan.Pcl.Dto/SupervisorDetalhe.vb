''' <summary>
''' Gathers a supervisor's id, Nome, Geral flag, ContaTesourariaId, Perfil (default Leitura) and
''' Decimal balances and limit. PrestacoesContas starts as Nothing, so callers must assign a list
''' before adding to it.
''' </summary>
Public Class SupervisorDetalhe

    Property SupervisorId As Integer
    Property Nome As String
    Property Geral As Boolean
    Property ContaTesourariaId As Integer
    Property Perfil As Supervisor.ENPerfil = Supervisor.ENPerfil.Leitura
    Property VlSaldo As Decimal
    Property PrestacoesContas As List(Of SupervisorDetalhePrestacaoContas)
    Property VlLimiteSangria As Decimal
    Property ObservacaoTela As String
    Property VlSaldoVinculado As Decimal

End Class
