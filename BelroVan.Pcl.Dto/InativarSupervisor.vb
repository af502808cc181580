''' <summary>
''' Request from UsuarioId to inactivate a supervisor, with an optional note.
''' </summary>
Public Class InativarSupervisor
    Public Property SupervisorId As Integer
    Public Property UsuarioId As Integer
    Public Property Observacao As String = ""

End Class
