''' <summary>
''' Plain data shapes for solicitation patterns: the pattern itself, its link to a solicitation type
''' with authorization, execution and approval rules, and per-user role flags within that pattern
''' and type. The link and user classes carry the pattern and type names and the type's entity kind
''' alongside the ids.
''' </summary>
Public Class PadraoSolicitacao
    Public Property PadraoSolicitacaoId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = True
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
End Class

''' <summary>
''' Identifies a pattern and type pair by both ids; the two name fields default to empty strings
''' rather than Nothing.
''' </summary>
Public Class PadraoSolicitacaoTipoSolicitacaoInfo

#Region " Propriedades "
    Public Property PadraoSolicitacaoId As Integer
    Public Property TipoSolicitacaoId As Integer
    Public Property Ativo As Boolean = True
    Public Property RegraAutorizacao As TipoSolicitacao.ENRegraAutorizacao
    Public Property RegraExecucao As TipoSolicitacao.ENRegraExecucao
    Public Property RegraAprovacao As TipoSolicitacao.ENRegraAprovacao
    Public Property PadraoSolicitacaoNome As String = ""
    Public Property TipoSolicitacaoNome As String = ""
    Public Property TipoEntidade As TipoSolicitacao.ENTipoEntidade

#End Region
End Class

Public Class PadraoSolicitacaoTipoSolicitacaoUsuarioInfo

#Region " Propriedades "

    Public Property PadraoSolicitacaoId As Integer
    Public Property TipoSolicitacaoId As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' A new instance starts as creator, viewer and active, with both authorizer flags, executor
    ''' and approver off until set.
    ''' </summary>
    Public Property Criador As Boolean = True
    Public Property Visualizador As Boolean = True
    Public Property Autorizador1 As Boolean = False
    Public Property Autorizador2 As Boolean = False
    Public Property Executor As Boolean = False
    Public Property Aprovador As Boolean = False
    Public Property Ativo As Boolean = True
    Public Property RegraAutorizacao As TipoSolicitacao.ENRegraAutorizacao
    Public Property RegraExecucao As TipoSolicitacao.ENRegraExecucao
    Public Property RegraAprovacao As TipoSolicitacao.ENRegraAprovacao
    Public Property PadraoSolicitacaoNome As String = ""
    Public Property TipoSolicitacaoNome As String = ""
    Public Property TipoEntidade As TipoSolicitacao.ENTipoEntidade
#End Region
End Class
