''' <summary>
''' Cadastro de Regionais
''' </summary>
Public Class RegionalInfo
	Public Property RegionalId As Integer
	Public Property Nome As String
	''' <summary>
	''' Defaults to False, so a new regional starts inactive unless set.
	''' </summary>
	Public Property Ativo As Boolean
End Class
