''' <summary>
''' Execution request for a solicitacao at a Nivel, with user, history and Concluida flag.
''' </summary>
Public Class ExecutarSolicitacaoReq

    Public Property SolicitacaoId As Integer
    Public Property Nivel As Integer
    Public Property UsuarioId As Integer
    Public Property Historico As String
    Public Property Concluida As Boolean

End Class
