''' <summary>
''' Plain record without initializers: identifiers, Nome, an Emissao date and two Decimal balances.
''' </summary>
Public Class SupervisorDetalhePrestacaoContas

    Public Property PrestacaoContasId As Long

    Public Property AgenciaId As Integer

    Public Property Nome As String

    Public Property Emissao As Date

    Public Property VlSaldoInicial As Decimal

    Public Property VlSaldoFinal As Decimal

End Class
