''' <summary>
''' Lists a TabelaComissao by id, Nome and Ativo, without its rates or Detalhes.
''' </summary>
Public Class TabelaComissaoInfo
#Region "Propriedades"
    Public Property TabelaComissaoId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean
#End Region
End Class
