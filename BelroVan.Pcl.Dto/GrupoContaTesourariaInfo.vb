''' <summary>
''' Reduced group view keeping only the id, Nome and Ativo.
''' </summary>
Public Class GrupoContaTesourariaInfo
    Public Property GrupoContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean
End Class
