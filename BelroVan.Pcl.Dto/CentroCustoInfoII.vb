''' <summary>
''' Minimal record holding a CentroCusto's Id, name, Sigla and active flag.
''' </summary>
Public Class CentroCustoInfoII
    Public Property CentroCustoId As Integer
    Public Property Nome As String
    Public Property Sigla As String
    Public Property Ativo As Boolean
End Class
