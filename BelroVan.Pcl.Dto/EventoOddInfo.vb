''' <summary>
''' One odd in a market: text label and Faixa, a decimal Cotacao, and Status Aberta and Resultado
''' Pendente by default.
''' </summary>
Public Class EventoOddInfo
    Public Property MercadoId As Int32
    Public Property Odd As String = ""
    Public Property Faixa As String = ""
    Public Property Cotacao As Decimal
    Public Property Status As EventoOdd.ENStatus = EventoOdd.ENStatus.Aberta
    Public Property Resultado As EventoOdd.ENResultado = EventoOdd.ENResultado.Pendente
End Class
