''' <summary>
''' Groups a list of ApostaInfoIIBODetalhe lines under one BolaoId with its name, start and end
''' dates, points and position; Detalhes stays Nothing until assigned.
''' </summary>
Public Class ApostaInfoIIBO

    Public Property Detalhes As List(Of ApostaInfoIIBODetalhe)

    Public Property BolaoId As Long

    Public Property BolaoNome As String

    Public Property BolaoInicio As Date

    Public Property BolaoFinal As Date

    Public Property PontosBolao As Integer

    Public Property PosicaoBolao As Integer

End Class
