''' <summary>
''' Carries back the created event's EventoId as an Int64.
''' </summary>
Public Class CriarEventoResp

    Public Property EventoId As Int64

End Class
