''' <summary>
''' Pairs one PerfilId with Usuarios, an integer list that starts as Nothing.
''' </summary>
Public Class PerfilUsuario
#Region "Propriedades"
    Public Property PerfilId As String
    Public Property Usuarios As List(Of Integer)
#End Region
End Class
