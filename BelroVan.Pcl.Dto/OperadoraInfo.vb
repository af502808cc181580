''' <summary>
''' Operadora subset without the audit fields, keeping Id, name, Ordem and active flag.
''' </summary>
Public Class OperadoraInfo
    Public Property OperadoraId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property Ativo As Boolean
End Class
