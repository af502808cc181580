''' <summary>
''' Carries a BolaoDezenaId, two title texts, a DataSorteio date, and Resultado, Premio and Vencedor
''' strings; Extracoes starts as Nothing, not as an empty list.
''' </summary>
Public Class BolaoDezenaResultadoInfo
    Public Property BolaoDezenaId As Int64
    Public Property Titulo As String = ""
    Public Property SubTitulo As String = ""
    Public Property DataSorteio As DateTime
    Public Property Resultado As String = ""
    Public Property Extracoes As List(Of String)
    Public Property Premio As String = ""
    Public Property Vencedor As String = ""
End Class
