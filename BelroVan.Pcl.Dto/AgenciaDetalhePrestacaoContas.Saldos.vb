''' <summary>
''' Histórico da prestações de contas de uma agencia bancária.
''' </summary>
Partial Public Class AgenciaDetalhePrestacaoContas

	Public Property Emissao As Date
	Public Property VlSaldoInicial As Decimal
	''' <summary>
	''' Decimal keeps cents exact: 100.10 minus 0.10 gives exactly 100.00.
	''' </summary>
	Public Property VlSaldoFinal As Decimal

End Class
