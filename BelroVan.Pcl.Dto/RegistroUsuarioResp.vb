''' <summary>
''' Carries RegistroUsuarioId, flags for phone and email token validation and for completion, and
''' the UsuarioId and LoginId. Assigning Nothing to the Boolean and Integer properties gives False
''' and 0, and both strings start empty.
''' </summary>
Public Class RegistroUsuarioResp
    Public Sub New()
        RegistroUsuarioId = ""
        ValidarTokenTelefone = Nothing
        ValidarTokenEmail = Nothing
        Finalizou = Nothing
        UsuarioId = Nothing
        LoginId = ""
    End Sub

    Public Property RegistroUsuarioId As String
    Public Property ValidarTokenTelefone As Boolean
    Public Property ValidarTokenEmail As Boolean
    Public Property Finalizou As Boolean

    Public Property UsuarioId As Integer
    Public Property LoginId As String
End Class
