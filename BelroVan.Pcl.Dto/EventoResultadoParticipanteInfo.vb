''' <summary>
''' Pairs a participant's Int32 id with a Nome that starts as Nothing.
''' </summary>
Public Class EventoResultadoParticipanteInfo
    Public Property ParticipanteId As Int32
    Public Property Nome As String
End Class
