''' <summary>
''' Data for one history entry of a solicitacao: who acted, the text, whether it is public,
''' attachments, and status and andamento before and after.
''' </summary>
Public Class CriarHistoricoSolicitacaoReq
    Public Property SolicitacaoId As Integer
    Public Property TipoHistorico As String
    Public Property UsuarioId As Integer
    Public Property Historico As String
    Public Property Publico As Boolean
    Public Property Anexos As String
    Public Property StatusAntes As Solicitacao.ENStatus
    Public Property StatusApos As Solicitacao.ENStatus
    Public Property AndamentoAntes As Solicitacao.ENAndamento
    Public Property AndamentoApos As Solicitacao.ENAndamento
End Class
