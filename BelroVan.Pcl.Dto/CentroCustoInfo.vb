''' <summary>
''' Cadastro de Centros de Custo ou Responsabilidade
''' </summary>
Public Class CentroCustoInfo
    Public Property CentroCustoId As Integer
    Public Property Nome As String
    Public Property Sigla As String
    ''' <summary>
    ''' Held as text, so ordering is lexical: "10" sorts before "9".
    ''' </summary>
    Public Property Ordem As String
Public Property Ativo As Boolean
End Class
