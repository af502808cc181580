''' <summary>
''' Request from UsuarioId to inactivate the user UsuarioAInativarId, with a note.
''' </summary>
Public Class InativarUsuario
    Public Property UsuarioAInativarId As Integer
    Public Property UsuarioId As Integer
    Public Property Observacao As String = ""

End Class
