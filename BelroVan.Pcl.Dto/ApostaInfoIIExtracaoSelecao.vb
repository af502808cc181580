''' <summary>
''' One numbered selection string with its prize value and result text.
''' </summary>
Public Class ApostaInfoIIExtracaoSelecao

    Public Property Sequencia As Integer

    Public Property Selecao As String

    Public Property VlPremio As Decimal

    Public Property Resultado As String

End Class
