' Reply to a bolão dezena bet: the server message, balance limit, pre-sale data, prize value, and
' the RetornoProcessamento status that IEmitirApostaResp requires.
Imports System

Public Class EmitirBolaoDezenaResp
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property MensagemServidor() As [String]
    Public Property SaldoLimite() As Decimal
    Public Property PreVenda() As PreVendaResp

    Public Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
    Public Property VlPremio() As Decimal

    Public Sub New()
    End Sub
End Class
