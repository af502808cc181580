Imports System.ComponentModel.DataAnnotations
''' <summary>
''' Cadastro de tesoureiros.
''' </summary>
''' <remarks>Tesoureiro é um caixa que realiza um conjunto de tarefas específicas e diárias.
''' Trata-se de um empregado (ou voluntário a ser determinado) da igreja que vai lidar dia a dia 
''' com o dinheiro e valores da Igreja.</remarks>
Public Class TesoureiroInfo

	''' <summary>
	''' Same key as Tesoureiro; Nome is added here and is absent from the full record.
	''' </summary>
	<Required(ErrorMessage:="Informe o empregado ou voluntário considerado como tesoureiro.")>
	<Key()>
	Public Property TesoureiroId As Integer
	Public Property Ativo As Boolean
	Public Property Nome As String

End Class
