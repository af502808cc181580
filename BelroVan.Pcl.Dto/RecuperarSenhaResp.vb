''' <summary>
''' Declares no members, so an instance carries no data beyond its type.
''' </summary>
Public Class RecuperarSenhaResp

End Class
