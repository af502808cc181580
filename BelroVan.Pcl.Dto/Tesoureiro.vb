Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

''' <summary>
''' Cadastro de tesoureiros.
''' </summary>
''' <remarks>Tesoureiro é um caixa que realiza um conjunto de tarefas específicas e diárias.
''' Trata-se de um empregado (ou voluntário a ser determinado) da igreja que vai lidar dia a dia 
''' com o dinheiro e valores da Igreja.</remarks>
Public Class Tesoureiro
	''' <summary>
	''' Marks the record key; as an Integer it is never Nothing, so unset means 0.
	''' </summary>
	<Required(ErrorMessage:="Informe o empregado ou voluntário considerado como tesoureiro.")>
	<Key()>
	Public Property TesoureiroId As Integer
	Public Property Ativo As Boolean
	Public Property Alteracao As Date
	Public Property TStamp As Byte()
	Public Property Observacao As String

	''' <summary>
	''' Not written to or read from JSON, so account lists never travel with this record.
	''' </summary>
	<JsonIgnore()>
       <Obsolete("Creio que não deveria ser utilizado aqui")>
       Public Property ContasTesouraria As List(Of Integer)

End Class
