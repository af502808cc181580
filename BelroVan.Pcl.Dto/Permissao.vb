''' <summary>
''' Carries a Permissao record keyed by a string PermissaoId; with no initializers, its strings and
''' TStamp start as Nothing and both booleans start False.
''' </summary>
Public Class Permissao
#Region "Propriedades"
    Public Property PermissaoId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property GrupoPermissaoId As String
    Public Property WorkForce As Boolean
#End Region
End Class
