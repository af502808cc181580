' Describes an account statement: opening and closing balances plus the entries between them.
' Lancamentos stays Nothing until assigned.
Imports System.Collections.Generic

Public Class ExtratoCliente
    Property SaldoInicial As Decimal
    Property SaldoFinal As Decimal
    Property Lancamentos As List(Of ExtratoClienteLancamento)
End Class
Public Class ExtratoClienteLancamento
    Property LancamentoTesourariaId As Long
    Property Data As DateTime
    Property Valor As Decimal
    Property Historico As String = ""
    ''' <summary>
    ''' Historico defaults to empty, but this name stays Nothing when unset.
    ''' </summary>
    Property EventoTesourariaNome As String
    Property ApostaId As Long
End Class
