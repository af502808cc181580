''' <summary>
''' Carries LoginId, Senha2Atual and NovaSenha2, each starting as an empty string.
''' </summary>
Public Class TrocarSenha2
#Region "Propriedades"
    Public Property LoginId As String = ""
    Public Property Senha2Atual As String = ""
    Public Property NovaSenha2 As String = ""
#End Region
End Class
