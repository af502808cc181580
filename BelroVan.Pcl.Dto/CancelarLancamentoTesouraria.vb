''' <summary>
''' Carries the LancamentoTesourariaId to cancel, the acting user and a Historico text.
''' </summary>
Public Class CancelarLancamentoTesouraria
    Public Property LancamentoTesourariaId As Long
    Public Property UsuarioId As Integer
    Public Property Historico As String
End Class
