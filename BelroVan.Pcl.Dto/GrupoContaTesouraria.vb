''' <summary>
''' Account group record with a TStamp byte array and Alteracao date alongside Ativo.
''' </summary>
Public Class GrupoContaTesouraria
    Public Property GrupoContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String
End Class
