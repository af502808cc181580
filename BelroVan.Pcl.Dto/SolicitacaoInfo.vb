' Plain data holder for one Solicitacao as it is listed or shown. It carries the record's own ids
' and fields next to display names from related records: the sub cost centre, the Padrao and the
' Tipo. Status and Andamento use enums nested in Solicitacao, while TipoEntidade and the three
' Regra properties use enums nested in TipoSolicitacao. SolicitacaoInfoFull extends it with action
' flags.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class SolicitacaoInfo


#Region "Prop"

    Public Property SolicitacaoId As Integer
    Public Property SolicitacaoIdOrigem As Integer
    Public Property TipoSolicitacaoId As Integer
    Public Property SubCentroCustoId As Integer
    Public Property UsuarioSolicitanteNome As String
    Public Property UsuarioIdSolicitante As Int32
    Public Property DataCriacao As Date
    Public Property Descricao As String
    Public Property Anexos As String
    Public Property Status As Solicitacao.ENStatus
    Public Property TipoEntidade As TipoSolicitacao.ENTipoEntidade
    ''' <summary>
    ''' IdEntidade is a Long, unlike the Integer ids, and is read together with TipoEntidade and
    ''' NomeEntidade.
    ''' </summary>
    Public Property IdEntidade As Long
    Public Property NomeEntidade As String
    Public Property Andamento As Solicitacao.ENAndamento
    Public Property SubCentroCustoNome As String
    Public Property RegraAutorizacao As TipoSolicitacao.ENRegraAutorizacao
    Public Property RegraExecucao As TipoSolicitacao.ENRegraExecucao
    Public Property RegraAprovacao As TipoSolicitacao.ENRegraAprovacao
    Public Property PadraoSolicitacaoNome As String
    Public Property TipoSolicitacaoNome As String
    Public Property PadraoSolicitacaoId As Integer
    Public Property DiasCriacao As Integer
    ''' <summary>
    ''' CustomData is the only member with an initializer, so it starts empty rather than Nothing.
    ''' </summary>
    Public Property CustomData As String = ""

#End Region 'Prop

End Class
