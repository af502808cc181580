''' <summary>
''' Holds a RifaId, two title texts, DataSorteio and Resultado; each string defaults to "".
''' </summary>
Public Class RifaResultadoInfo
    Public Property RifaId As Int64
    Public Property Titulo As String = ""
    Public Property SubTitulo As String = ""
    Public Property DataSorteio As DateTime
    Public Property Resultado As String = ""
End Class
