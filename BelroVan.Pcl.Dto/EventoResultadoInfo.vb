''' <summary>
''' Event result with its start time and categories; Resultado and the Participantes list both start
''' as Nothing.
''' </summary>
Public Class EventoResultadoInfo
    Public Property EventoId As Int64
    Public Property InicioEvento As DateTime
    Public Property Resultado As String
    Public Property Participantes As List(Of EventoResultadoParticipanteInfo)

    Public Property CategoriaId As Integer
    Public Property TorneioId As Integer
End Class
