''' <summary>
''' Plain request data holding SolicitacaoId, UsuarioId, a Historico text and the Aprovada flag.
''' </summary>
Public Class AprovarSolicitacaoReq
    Public Property SolicitacaoId As Int32
    Public Property UsuarioId As Int32
    Public Property Historico As String
    Public Property Aprovada As Boolean
End Class
