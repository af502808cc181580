''' <summary>
''' Full Operadora record with an edit date, TStamp bytes and notes; Ordem is typed as String.
''' </summary>
Public Class Operadora
    Public Property OperadoraId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property Ativo As Boolean
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String
End Class
