' Grupo reply with two levels: a lot-level result (lot id, limit balance, processing result) and a
' detail list. Each detail inherits the base response and reports its own extraction, selection
' and outcome.
Imports System
Imports System.Collections.Generic

Public Class EmitirRifaGrupoResp
    Public Sub New()
    End Sub

    Public Property LoteCriacaoId As Long

    Public Property SaldoLimite As Decimal

    Public Property Detalhes As List(Of EmitirRifaGrupoRespDetalhe)

    Public Property RetornoProcessamento As RetornoProcessamento

End Class

Public Class EmitirRifaGrupoRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Long

    Public Property ExtracaoData As DateTime

    Public Property Selecao As String

    ''' <summary>
    ''' Starts as an empty string, so a detail that gets no message never reads as Nothing.
    ''' </summary>
    Public Property Mensagem As String = ""

    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

End Class
