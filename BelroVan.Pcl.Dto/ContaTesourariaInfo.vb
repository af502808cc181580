''' <summary>
''' Read view of a ContaTesouraria without TStamp, Alteracao or Observacao. It adds group and
''' operator names beside their ids, and Tipo defaults to Caixa.
''' </summary>
Public Class ContaTesourariaInfo
    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property Ativo As Boolean
    Public Property GrupoContaTesourariaId As Integer
    Public Property GrupoContaTesourariaNome As String
    Public Property Tipo As ContaTesouraria.ENTipo = ContaTesouraria.ENTipo.Caixa
    Public Property OperadoraId As Integer
    Public Property OperadoraNome As String
    Public Property Favorita As Boolean = False
End Class
