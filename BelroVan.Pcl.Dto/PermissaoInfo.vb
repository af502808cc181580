''' <summary>
''' A slimmer Permissao view without Alteracao, TStamp or Observacao, adding GrupoPermissaoNome
''' beside GrupoPermissaoId.
''' </summary>
Public Class PermissaoInfo
#Region "Propriedades"
    Public Property PermissaoId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property GrupoPermissaoId As String
    Public Property WorkForce As Boolean
    Public Property GrupoPermissaoNome As String
#End Region
End Class
