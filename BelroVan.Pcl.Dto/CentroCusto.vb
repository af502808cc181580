''' <summary>
''' Holds one cost-centre record; CentroCustoInfo carries the same fields without Alteracao, TStamp
''' and Observacao.
''' </summary>
Public Class CentroCusto

    Public Property CentroCustoId As Integer
    Public Property Nome As String
    Public Property Sigla As String
Public Property Ordem As String
Public Property Ativo As Boolean

Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String

End Class
