''' <summary>
''' Request bodies for creating logs: a general entry with tag, Localizacao, Erro and KeyValue bags,
''' and an entry tied to UsuarioId, ApostaId and Nsu. Data defaults to creation time.
''' </summary>
Public Class CriarLogReq
    Public Property Data As Date = Date.Now
    Public Property Log As String = ""
    Public Property Tag As String = ""
    Public Property Localizacao As Localizacao
    Public Property Erro As Erro
    Public Property Bags As List (Of KeyValue)
    Public Property UsuarioId As Integer
End Class


Public Class CriarLogApostaReq
    Public Property Data As Date = Date.Now
    Public Property UsuarioId As Integer
    Public Property ApostaId As Long
    Public Property Nsu As String = ""
    Public Property Log As String = "" 'Somente para log de erros!
End Class
