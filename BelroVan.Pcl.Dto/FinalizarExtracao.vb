''' <summary>
''' Carries an extraction id, a user id, history text and a Forcada flag.
''' </summary>
Public Class FinalizarExtracao
    Property ExtracaoId As Long
    Property UsuarioId As Int32
    Property Historico As String
    Property Forcada As Boolean
End Class
