''' <summary>
''' Plain property holders keyed by a 64-bit ApostaId; they share no state or logic.
''' </summary>
Public Class AcaoApostaReq
    Public Property ApostaId As Int64
    Public Property UsuarioId As Integer
End Class

Public Class AcaoApostaResp
    Public Property Mensagem As String = ""
    ''' <summary>
    ''' Cupons has no initializer, so it stays Nothing until assigned.
    ''' </summary>
    Public Property Cupons As List(Of String)
End Class
Public Class AcaoAposta
    Public Property ApostaId As Int64
    Public Property Localizador As String
    Public Property Cupom As String = ""
    Public Property Status As String = ""
End Class
