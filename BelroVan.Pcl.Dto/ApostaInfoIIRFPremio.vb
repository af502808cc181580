''' <summary>
''' One prize entry whose Tipo, a RifaPremio.ENTipo value, sits beside both a Valor amount and an
''' Objeto text.
''' </summary>
Public Class ApostaInfoIIRFPremio

    Public Property Sequencia As Integer

    Public Property Premio As String

    Public Property Tipo As RifaPremio.ENTipo

    Public Property Valor As Decimal

    Public Property Objeto As String

End Class
