''' <summary>
''' Holds one ledger entry row: its own and origin ids, date, signed amount and text, the ids of the
''' linked event, account, group, bet, voucher and accountability records, and their display names
''' and ordering strings. Valor is the only stored amount, and the two read-only properties derive
''' an unsigned amount and a credit/debit label from it.
''' </summary>
Public Class LancamentoTesourariaPivotInfo
    Public Property LancamentoTesourariaId As Int64
    Public Property LancamentoTesourariaIdOrigem As Int64
    Public Property Origem As String
    Public Property Data As DateTime
    Public Property EventoTesourariaId As Int64
    Public Property ContaTesourariaId As Int32
    Public Property FinalizadoraId As Int32
    Public Property Valor As Decimal
    ''' <summary>
    ''' Historico starts as an empty string, while the other string properties start as Nothing.
    ''' </summary>
    Public Property Historico As String = ""
    Public Property Referencia As String
    Public Property Tag As String
    Public Property EventoTesourariaNome As String
    Public Property EventoTesourariaOrdem As String
    Public Property ContaTesourariaNome As String
    Public Property ContaTesourariaOrdem As String
    Public Property ApostaId As Int64
    Public Property VoucherId As Int64
    Public Property GrupoContaTesourariaId As Int32
    Public Property GrupoContaTesourariaNome As String
    Public Property PrestacaoContasId As Int64
    Public Property ContaTesourariaTipo As ContaTesouraria.ENTipo = ContaTesouraria.ENTipo.Caixa
    Public Property BorderoSupervisorId As Int64
    Public ReadOnly Property ValorContabil As Decimal
        Get
            ' Returns the magnitude of Valor, so 150 and -150 both give 150, and 0 gives 0.
            If Valor > 0 Then Return Valor Else Return Valor * -1
        End Get
    End Property
    Public ReadOnly Property Sinal As String
        Get
            ' Only a strictly positive Valor gives "CR", so a zero amount is labelled "DB" along
            ' with negatives.
            If Valor > 0 Then
                Return "CR"
            Else
                Return "DB"
            End If
        End Get
    End Property
    Public Property ContaTesourariaOperadoraId As Int32
End Class
