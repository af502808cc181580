''' <summary>
''' Gathers, for one RifaId with its title and draw date, three separate lists: numbers, prizes and
''' extra prizes won. Each list stays Nothing until assigned.
''' </summary>
Public Class ApostaInfoIIRF

    Public Property RifaId As Long
    Public Property RifaTitulo As String
    Public Property RifaDataSorteio As Date

    Public Property Numeros As List(Of ApostaInfoIIRFNumero)
    Public Property Premios As List(Of ApostaInfoIIRFPremio)
    Public Property PremiosExtrasGanhos As List(Of ApostaInfoIIRFPremiosExtraGanho)

End Class
