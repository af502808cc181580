''' <summary>
''' Cadastro de localidades
''' </summary>
Public Class LocalidadeInfo

	Public Property LocalidadeId As Integer
	Public Property Nome As String
	Public Property RegionalId As Integer
	''' <summary>
	''' Carries the regional's name alongside its id, so lists need no lookup.
	''' </summary>
	Public Property RegionalNome As String

   End Class
