''' <summary>
''' Pairs one PerfilId with Permissoes, a string list that starts as Nothing.
''' </summary>
Public Class PerfilPermissao
#Region "Propriedades"
    Public Property PerfilId As String
    Public Property Permissoes As List(Of String)
#End Region
End Class
