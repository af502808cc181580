''' <summary>
''' Adds user identity and two day counters to the four inherited Decimal figures. LoginId and Nome
''' start as empty strings, not Nothing.
''' </summary>
Public Class DetalhesWebPublicUser
    Inherits DetalheClienteAtualizado

    Public Sub New()
        LoginId = ""
        Nome = ""
    End Sub

    Public Property UsuarioId As Integer
    Public Property LoginId As String
    Public Property Nome As String
    Public Property DiasValidadeSenha As Integer
    Public Property DiasPassado As Integer

End Class
