' Carries the result of issuing a bingo bet: a detail object with draw, room and round ids, card
' count and values, plus a card list holding each card's id and number text.
Imports System.Collections.Generic

Public Class EmitirBingoRespDetalheCartela

        Public Property CartelaId As Int64
        Public Property Numeros As String

    End Class

Public Class EmitirBingoRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId() As Int64
    Public Property ExtracaoData() As Date
    Public Property SalaId() As Int64
    Public Property RodadaId() As Int64
    Public Property SalaNome() As String
    Public Property QtCartelas As Int32
    Public Property VlCartela As Decimal
    Public Property VlAposta As Decimal
    Public Property VlPremioMaximo() As Decimal

    ''' <summary>
    ''' Not created by the constructor, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Cartelas() As List(Of EmitirBingoRespDetalheCartela)

    Public Sub New()
        ' Starts Mensagem as an empty string so readers need not check for Nothing.
        Mensagem = ""
    End Sub

    Public Property Mensagem() As String
    Public Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
End Class
