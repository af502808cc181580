' Quina Sorte reply made of two levels: an outer object with the lot id, limit balance and overall
' processing result, plus a list of detail items.
Imports System

Public Class EmitirQuinaSorteResp

    Public Property LoteCriacaoId As Long

    Public Property SaldoLimite As Decimal

    Public Property Detalhes As List(Of EmitirQuinaSorteRespDetalhe)

    Public Property RetornoProcessamento As RetornoProcessamento

End Class

''' <summary>
''' Each detail inherits the base response and has its own RetornoProcessamento, so each entry can
''' carry a different outcome from the others.
''' </summary>
Public Class EmitirQuinaSorteRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Long

    Public Property ExtracaoData As DateTime

    Public Property Selecao As String

    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

End Class
