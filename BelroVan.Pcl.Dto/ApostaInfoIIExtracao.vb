''' <summary>
''' Ties an ExtracaoId, its name and date to a FaixaSelecao, a game count, a Corridas string and a
''' list of ApostaInfoIIExtracaoSelecao entries, which stays Nothing until assigned.
''' </summary>
Public Class ApostaInfoIIExtracao

    Public Property FaixaSelecao As Integer

    Public Property ExtracaoId As Long
    Public Property ExtracaoNome As String
    Public Property ExtracaoData As Date

    Public Property QtJogo As Integer

    Public Property Detalhes As List(Of ApostaInfoIIExtracaoSelecao)

    Public Property Corridas As String

End Class
