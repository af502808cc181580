''' <summary>
''' Wraps a single PracaRifaId; no other data travels with it.
''' </summary>
Public Class PracaRifaAgenciaWorkForce

    Public Property PracaRifaId As Integer

End Class
