''' <summary>
''' Cancellation request: which solicitacao, the acting user and the history text.
''' </summary>
Public Class CancelarSolicitacaoReq

    Public Property SolicitacaoId As Integer
    Public Property UsuarioId As Integer
    Public Property Historico As String

End Class
