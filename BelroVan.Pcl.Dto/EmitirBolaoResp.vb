' Bolao reply: the base response plus a server message, limit balance, pre-sale data and the
' processing result exposed through IEmitirApostaResp.
Imports System

Public Class EmitirBolaoResp
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property MensagemServidor As String

    Public Property SaldoLimite As Decimal

    Public Property PreVenda As PreVendaResp

    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

End Class
