''' <summary>
''' Carries a Perfil record; no property has an initializer, so its strings and TStamp start as
''' Nothing.
''' </summary>
Public Class Perfil
#Region "Propriedades"
    Public Property PerfilId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property GrupoPerfilId As String
#End Region
End Class
