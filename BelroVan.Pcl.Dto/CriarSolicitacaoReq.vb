Imports Newtonsoft.Json.Linq

''' <summary>
''' Integer ids left unset arrive as 0. IdEntidade is a Long, unlike the other ids. CustomData
''' stays Nothing unless the caller sets it.
''' </summary>
Public Class CriarSolicitacaoReq
    Public Property SolicitacaoIdOrigem As Integer
    Public Property SubCentroCustoId As Integer
    Public Property TipoSolicitacaoId As Integer
    Public Property Descricao As String
    Public Property UsuarioIdSolicitante As Integer
    Public Property UsuarioIdCriacao As Integer

    '### Vinculo com entidate de negocio. Geralmente uma Obrigacao ############################################

    ' Tipo da entidade com quem a solicitacao possui vinculo. Identifica de qual tabela a entidade será usada.
    Public Property TipoEntidade As TipoSolicitacao.ENTipoEntidade = TipoSolicitacao.ENTipoEntidade.SubCentroCusto

    ' Id da Entidade de negócios onde os dados foram originados.
    Public Property IdEntidade As Long

    ' Nome da entidade de negocio onde os dados foram originados.
    Public Property NomeEntidade As String

    ' CustomData
    Public Property CustomData As JObject

End Class
