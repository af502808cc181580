''' <summary>
''' Pairs a request carrying only a user id with a response listing statement ids as Long values.
''' </summary>
Public Class PrestacaoContasAutomaticaBmReq
    Public Property UsuarioId As Integer
End Class

Public Class PrestacaoContasAutomaticaBmResp
    Public Property PrestacoesContas As List(Of Long)
End Class
