' Batch reply to a Keno bet; the outer object holds the creation batch id, balance limit and
' overall status, and each detail reports one draw.
Imports System
Imports System.Collections.Generic

Public Class EmitirKenoResp

    Public Property LoteCriacaoId() As Int64
    Public Property SaldoLimite() As Decimal
    Public Property Detalhes() As List(Of EmitirKenoRespDetalhe)

    Public Property RetornoProcessamento() As RetornoProcessamento

    Public Sub New()
    End Sub

End Class

''' <summary>
''' A per-draw entry with its date, selection text, message and status; this detail implements
''' IEmitirApostaResp, the outer reply does not.
''' </summary>
Public Class EmitirKenoRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId() As Int64
    Public Property ExtracaoData() As Date
    Public Property Selecao() As String
    Public Property Mensagem() As String
    Public Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

    Public Sub New()
        ' An empty default keeps Mensagem non-null when no message is set.
        Mensagem = ""
    End Sub

End Class
