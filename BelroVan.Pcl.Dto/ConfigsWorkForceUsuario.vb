''' <summary>
''' Carries a user's enabled UsuarioContaTesourariaWorkforce entries; the list starts as Nothing.
''' </summary>
Public Class ConfigsWorkForceUsuario

    Public Property ContasTesourariaHabilitadas As List(Of UsuarioContaTesourariaWorkforce)

End Class
