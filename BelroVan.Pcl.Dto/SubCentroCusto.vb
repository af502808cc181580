''' <summary>
''' Plain settable record; TipoOperacao defaults to Direta, the enum's first member, while Nome,
''' Sigla, Ordem, Observacao and the TStamp byte array have no initializer and start as Nothing.
''' </summary>
Public Class SubCentroCusto
    
    Public Enum ENTipoOperacao
        Direta
        Indireta
    End Enum

    Public Property SubCentroCustoId As Integer

    Public Property CentroCustoId As Integer

    Public Property OperadoraId As Integer

    Public Property Nome As String

    Public Property Sigla As String

    Public Property Ordem As String

    Public Property Ativo As Boolean

    Public Property Alteracao As DateTime

    Public Property TStamp As Byte()

    Public Property Observacao As String

    Public Property TipoOperacao As ENTipoOperacao = ENTipoOperacao.Direta

    Public Property PadraoSolicitacaoId As Integer

    Public Property GrupoRiscoZooId As Integer

End Class
