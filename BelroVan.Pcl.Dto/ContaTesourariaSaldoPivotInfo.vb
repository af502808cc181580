''' <summary>
''' Flat balance row that carries group, type and operator ids but no nested entries. Tipo defaults
''' to Caixa and OperadoraId to zero.
''' </summary>
Public Class ContaTesourariaSaldoPivotInfo
    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property VlSaldo As Decimal
    Public Property GrupoContaTesourariaId As Integer
    Public Property GrupoContaTesourariaNome As String
    Public Property Tipo As ContaTesouraria.ENTipo = ContaTesouraria.ENTipo.Caixa

    Public Property OperadoraId As Integer
End Class
