' Batch reply to a Dralero bet; the outer object holds the creation batch id, balance limit and
' overall status, and Detalhes holds one entry per draw.
Imports System
Imports System.Collections.Generic

Public Class EmitirBolaoDraleroResp

    Public Property LoteCriacaoId() As Int64
    Public Property SaldoLimite() As Decimal
    Public Property Detalhes() As List(Of EmitirBolaoDraleroRespDetalhe)

    Public Property RetornoProcessamento() As RetornoProcessamento

    Public Sub New()
    End Sub

End Class

''' <summary>
''' A per-draw result with selection text, message, status and a third-party draw id; only this
''' detail, not the outer reply, implements IEmitirApostaResp.
''' </summary>
Public Class EmitirBolaoDraleroRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId() As Int64
    Public Property ExtracaoData() As Date
    Public Property Selecao() As String
    Public Property Mensagem() As String
    Public Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
    Public Property ExtracaoIdTerceiros As Int64

    Public Sub New()
        ' An empty default keeps Mensagem non-null for details that get no message.
        Mensagem = ""
    End Sub

End Class
