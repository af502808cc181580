''' <summary>
''' Cadastro de tesoureiros.
''' </summary>
Public Class TesoureiroContaTesouraria

	''' <summary>
	''' One row links one treasurer to one treasury account by their ids.
	''' </summary>
	Public Property TesoureiroId As Integer
	Public Property ContaTesourariaId As Integer

	Public Property Ativo As Boolean
	''' <summary>
	''' Data de inclusão
	''' </summary>
	Public Property Alteracao As Date
	Public Property TStamp As Byte()
	Public Property Observacao As String

End Class
