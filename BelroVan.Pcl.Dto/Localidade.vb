''' <summary>
''' Cadastro de localidades
''' </summary>
Public Class Localidade

	Public Property LocalidadeId As Integer
	Public Property Nome As String
       ''' <summary>
       ''' Holds the RegionalId of a Regional record; LocalidadeInfo adds the matching RegionalNome.
       ''' </summary>
       Public Property RegionalId As Integer
       Public Property Ativo As Boolean

       Public Property Alteracao As Date
       Public Property TStamp As Byte()
       Public Property Observacao As String

End Class
