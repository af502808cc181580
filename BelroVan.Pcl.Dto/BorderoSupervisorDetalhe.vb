''' <summary>
''' One bordero line, either a PrestacaoContas or a LancamentoTesouraria entry according to Tipo,
''' which defaults to LancamentoTesouraria; its text fields start empty rather than Nothing.
''' </summary>
Public Class BorderoSupervisorDetalhe

    Public Enum ENTipo
        PrestacaoContas
        LancamentoTesouraria
    End Enum

    Public Property Tipo As ENTipo = BorderoSupervisorDetalhe.ENTipo.LancamentoTesouraria
    Public Property Historico As String = ""
    Public Property Executado As Boolean = True
    Public Property PrestacaoContasId As Long
    Public Property Valor As Decimal
    Public Property Observacao As String = ""
    Public Property LancamentoTesourariaId As Long
    Public Property Data As DateTime
End Class
