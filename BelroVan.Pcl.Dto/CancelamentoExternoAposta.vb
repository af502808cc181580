''' <summary>
''' Identifies a bet by a Long id, together with an agency, a user and an observation.
''' </summary>
Public Class CancelamentoExternoAposta
    Public Property AgenciaId As Integer
    Public Property UsuarioId As Integer
    Public Property ApostaId As Long
    Public Property Observacao As String = ""
End Class
