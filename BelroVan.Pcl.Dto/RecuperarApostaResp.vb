''' <summary>
''' Answers a bet retrieval with a list of detail entries, which stays Nothing until it is assigned.
''' </summary>
Public Class RecuperarApostaResp

    Public Property Detalhes As List(Of RecuperarApostaRespDetalhe)
End Class
