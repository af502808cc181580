''' <summary>
''' Cadastro de tesoureiros.
''' </summary>
Public Class TesoureiroContaTesourariaInfo

	''' <summary>
	''' Pairs TesoureiroId with ContaTesourariaId like TesoureiroContaTesouraria, adding both names
	''' instead of audit fields.
	''' </summary>
	Public Property TesoureiroId As Integer
	Public Property ContaTesourariaId As Integer
	Public Property Ativo As Boolean
	Public Property TesoureiroNome As String
	Public Property ContaTesourariaNome As String

End Class
