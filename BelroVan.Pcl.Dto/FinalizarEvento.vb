''' <summary>
''' Same fields as FinalizarBolao, keyed by EventoId, plus a Forcada flag.
''' </summary>
Public Class FinalizarEvento
    Public Property EventoId As Int64
    Public Property UsuarioId As Int32
    Public Property Historico As String
    Public Property Forcada As Boolean
End Class
