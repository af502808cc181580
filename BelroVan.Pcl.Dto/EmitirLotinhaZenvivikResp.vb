' Batch reply to a Lotinha Zenvivik bet: the outer object holds the creation batch id, balance
' limit and overall status, and Detalhes lists per-draw results.
Imports System
Imports System.Collections.Generic

Public Class EmitirLotinhaZenvivikResp

    Public Property LoteCriacaoId As Int64
    Public Property SaldoLimite As Decimal
    Public Property Detalhes As List(Of EmitirLotinhaZenvivikRespDetalhe)

    Public Property RetornoProcessamento As RetornoProcessamento

    Public Sub New()
    End Sub

End Class

''' <summary>
''' Each detail has a draw id, date, selection text and status; only this detail implements
''' IEmitirApostaResp.
''' </summary>
Public Class EmitirLotinhaZenvivikRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Int64
    Public Property ExtracaoData As Date
    Public Property Selecao As String
    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

    Public Sub New()
    End Sub

End Class
