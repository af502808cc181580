''' <summary>
''' Data holder keyed by string EstadoId, carrying an integer PaisId; strings start empty and TStamp
''' starts as Nothing.
''' </summary>
Public Class Estado
    Public Property EstadoId As String = ""
    Public Property Nome As String = ""
    Public Property PaisId As Integer
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property Atualizacao As String = ""
End Class
