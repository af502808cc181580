' Batch reply to a Lotinha bet: the outer object holds the creation batch id, balance limit and
' overall status, and Detalhes lists per-draw results.
Imports System
Imports System.Collections.Generic

Public Class EmitirLotinhaResp

    Public Property LoteCriacaoId As Int64
    Public Property SaldoLimite As Decimal
    Public Property Detalhes As List(Of EmitirLotinhaRespDetalhe)

    Public Property RetornoProcessamento As RetornoProcessamento

    Public Sub New()
    End Sub

End Class

''' <summary>
''' Each detail has a draw id, date, selection text and status, but no Mensagem, unlike the Keno
''' detail.
''' </summary>
Public Class EmitirLotinhaRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Int64
    Public Property ExtracaoData As Date
    Public Property Selecao As String
    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

    Public Sub New()
    End Sub

End Class
