''' <summary>
''' SubCentroCusto record holding its CentroCustoId and OperadoraId alongside name, Sigla and active
''' flag.
''' </summary>
Public Class SubCentroCustoInfoII
    Public Property SubCentroCustoId As Integer
    Public Property CentroCustoId As Integer
    Public Property Nome As String
    Public Property Sigla As String
    Public Property Ativo As Boolean
    Public Property OperadoraId As Integer
End Class
