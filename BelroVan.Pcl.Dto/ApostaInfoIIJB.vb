''' <summary>
''' Heads a list of ApostaInfoIIJBDetalhe lines with one ExtracaoId, its name, date and hour label;
''' Detalhes stays Nothing until assigned.
''' </summary>
Public Class ApostaInfoIIJB

    Public Property ExtracaoId As Long

    Public Property ExtracaoNome As String

    Public Property ExtracaoData As Date

    Public Property ExtracaoLabelHora As String

    Public Property Detalhes As List(Of ApostaInfoIIJBDetalhe)

End Class
