''' <summary>
''' Emission request built on EmitirApostaReqBase and adding a list of rounds. Each round carries
''' ids, card value, card count and amount, and EmitirBingoResp returns the batch id, limit balance,
''' details and processing result.
''' </summary>
Public Class EmitirBingoReq
    Inherits EmitirApostaReqBase


    ''' <summary>
    ''' No initializer, so this stays Nothing until it is assigned.
    ''' </summary>
    Public Property Rodadas As List(Of EmitirBingoReqRodada)

End Class

Public Class EmitirBingoReqRodada
    Public Property ExtracaoId As Int64

    Public Property SalaId As Int64

    Public Property RodadaId As Int64

    Public Property VlPremioMaximo As Decimal

    Public Property VlCartela As Decimal

    Public Property QtCartelas As Integer

    Public Property VlAposta As Decimal
End Class

Public Class EmitirBingoResp

    Public Property LoteCriacaoId As Int64

    Public Property SaldoLimite As Decimal

    Public Property Detalhes As List(Of EmitirBingoRespDetalhe)

    Public Property RetornoProcessamento As RetornoProcessamento

End Class
