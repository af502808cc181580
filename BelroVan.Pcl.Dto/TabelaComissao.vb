''' <summary>
''' Describes a TabelaComissao: header fields, a Tipo chosen from ENTipo, seventeen named TxComissao
''' rates, and Detalhes, a list of TabelaComissaoDetalhe rows. ENTipo has the single member
''' QtdJogosPercentual, which is also Tipo's default, so a new table has that type even if Tipo is
''' never set. Each detail row carries a QtdInicial to QtdFinal integer range with its own
''' TxComissao, TxPremioReduzida and TxComissaoReduzida. All decimal rates default to 0, while
''' Detalhes has no initializer and stays Nothing until assigned.
''' </summary>
Public Class TabelaComissao
#Region "Enum"
    ''' <summary>
    ''' Tipo de Tabela de Comissões
    ''' </summary>
    Public Enum ENTipo
        QtdJogosPercentual
    End Enum
#End Region

#Region "Propriedades"
    Public Property TabelaComissaoId As Integer
    Public Property Nome As String
    Public Property Tipo As ENTipo = ENTipo.QtdJogosPercentual
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property Detalhes As List(Of TabelaComissaoDetalhe)
    Public Property TxComissaoSeninha As Decimal = 0
    Public Property TxComissaoQuininha As Decimal = 0
    Public Property TxComissaoZoo As Decimal = 0
    Public Property TxComissaoKeno As Decimal = 0
    Public Property TxComissaoQuinaSorte As Decimal = 0
    Public Property TxComissaoSenaSorte As Decimal = 0
    Public Property TxComissaoTimeCerto As Decimal = 0
    Public Property TxComissaoBolaoDralero As Decimal = 0
    Public Property TxComissaoRifaDezena As Decimal = 0
    Public Property TxComissaoLotinha As Decimal = 0
    Public Property TxComissaoRifaGrupo As Decimal = 0
    Public Property TxComissaoRifaCentena As Decimal = 0
    Public Property TxComissaoRifaMilhar As Decimal = 0
    Public Property TxComissaoSuperRifa As Decimal = 0
    Public Property TxComissaoLotinhaZenvivik As Decimal = 0
    Public Property TxComissaoBingo As Decimal = 0
    Public Property TxComissaoSuperMania As Decimal = 0
#End Region
End Class

Public Class TabelaComissaoDetalhe
#Region "Propriedades"
    Public Property QtdInicial As Integer
    Public Property QtdFinal As Integer
    Public Property TxComissao As Decimal = 0
    Public Property TxPremioReduzida As Decimal = 0
    Public Property TxComissaoReduzida As Decimal = 0
#End Region
End Class
