''' <summary>
''' Response to a rifa emission. It extends the base bet response and exposes RetornoProcessamento
''' through IEmitirApostaResp. It also carries the adjusted selections, a server message,
''' SaldoLimite, PreVenda data and string-to-decimal Numeros pairs.
''' </summary>
Public Class EmitirRifaResp
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    #Region " Properties "

    Property SelecaoAjustada() As List(Of String)
    Property MensagemServidor() As String
    Property SaldoLimite() As Decimal
    Property PreVenda() As PreVendaResp
    Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
    Property Numeros() As List(Of KeyValuePair(Of String, Decimal))

    #End Region

End Class
