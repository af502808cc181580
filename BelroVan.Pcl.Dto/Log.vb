''' <summary>
''' Stored log entry with the same fields as CriarLogReq, plus LogId, TStamp bytes, Alteracao and a
''' Sessao in place of UsuarioId. Data defaults to creation time and the text fields default to
''' empty.
''' </summary>
Public Class Log

    Public Property LogId As Long

    Public Property TStamp As Byte()

    Public Property Alteracao As Date 'Use DateTime to prevent double.minvalue problem on SQL
    Public Property Data As Date = Date.Now
    Public Property Log As String = ""
    Public Property Tag As String = ""
    Public Property Localizacao As Localizacao
    Public Property Sessao As Sessao
    Public Property Erro As Erro
    Public Property Bags As List (Of KeyValue)

End Class
