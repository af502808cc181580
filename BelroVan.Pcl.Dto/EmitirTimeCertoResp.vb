''' <summary>
''' Batch response that groups EmitirTimeCertoRespDetalhe entries under LoteCriacaoId, with
''' SaldoLimite and an overall RetornoProcessamento.
''' </summary>
Public Class EmitirTimeCertoResp

    #Region " Properties "

    Property LoteCriacaoId As Long
    Property SaldoLimite As Decimal
    Property Detalhes As List(Of EmitirTimeCertoRespDetalhe)
    Property RetornoProcessamento As RetornoProcessamento

    #End Region

End Class
