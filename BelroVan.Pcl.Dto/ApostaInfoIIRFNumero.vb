''' <summary>
''' One numbered entry holding a number string, its colocacao, prize value and result text.
''' </summary>
Public Class ApostaInfoIIRFNumero

    Public Property Sequencia As Integer

    Public Property Numero As String

    Public Property Colocacao As String

    Public Property VlPremio As Decimal

    Public Property Resultado As String

End Class
