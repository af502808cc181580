''' <summary>
''' Pairs a PermissaoId with a UsuarioId, which subclasses may override.
''' </summary>
Public Class PermissaoUsuarioInfo

    Property PermissaoId As String
    Overridable Property UsuarioId As Integer

End Class
