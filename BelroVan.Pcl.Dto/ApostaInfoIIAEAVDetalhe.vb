''' <summary>
''' Carries one detail line: an event's id, name, start, result and status, a market, odd and range
''' with their names, a Cotacao price and a result. The market, odd and range strings start empty;
''' the other strings start as Nothing.
''' </summary>
Public Class ApostaInfoIIAEAVDetalhe

    Public Property Sequencia As Integer

    Public Property EventoId As Long
    Public Property EventoNome As String
    Public Property EventoInicioEvento As Date
    Public Property EventoResultado As String
    Public Property EventoStatus As String

    Public Property MercadoId As Integer
    Public Property MercadoNome As String = ""

    Public Property Odd As String = ""
    Public Property OddNome As String = ""
    Public Property Faixa As String = ""
    Public Property FaixaNome As String = ""

    Public Property Cotacao As Decimal
    Public Property Resultado As String

End Class
