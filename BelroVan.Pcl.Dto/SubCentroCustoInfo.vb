''' <summary>
''' Flat record that pairs its own id, Nome, Sigla, Ordem and Ativo with matching CentroCusto,
''' Operadora and PadraoSolicitacao fields; no initializers, so strings start as Nothing.
''' </summary>
Public Class SubCentroCustoInfo
    
    Public Property SubCentroCustoId As Integer

    Public Property CentroCustoId As Integer

    Public Property Nome As String

    Public Property Sigla As String

    Public Property Ordem As String

    Public Property Ativo As Boolean

    Public Property CentroCustoNome As String

    Public Property CentroCustoSigla As String

    Public Property CentroCustoOrdem As String

    Public Property CentroCustoAtivo As Boolean

    Public Property OperadoraId As Integer

    Public Property OperadoraNome As String

    Public Property PadraoSolicitacaoId As Integer

    Public Property PadraoSolicitacaoNome As String

End Class
