''' <summary>
''' Bundles Telefone, Email, Token and Senha in one request. The constructor empties all four, so
''' none of them starts as Nothing.
''' </summary>
Public Class RecuperarSenhaReq

    Public Sub New()
        Me.Telefone = ""
        Me.Email = ""
        Token = ""
        Senha = ""
    End Sub

    Public Property Telefone As String
    Public Property Email As String
    Public Property Token As String
    Public Property Senha As String

End Class
