''' <summary>
''' A slimmer Perfil view without TStamp or Observacao, adding GrupoPerfilNome beside GrupoPerfilId.
''' </summary>
Public Class PerfilInfo
#Region "Propriedades"
    Public Property PerfilId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property GrupoPerfilId As String
    Public Property GrupoPerfilNome As String
#End Region
End Class
