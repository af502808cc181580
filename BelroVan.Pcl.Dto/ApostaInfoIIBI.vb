''' <summary>
''' Wraps a list of ApostaCartelaBingoInfo entries; Detalhes stays Nothing until a caller assigns a
''' list.
''' </summary>
Public Class ApostaInfoIIBI

    Public Property Detalhes As List(Of ApostaCartelaBingoInfo)


End Class
