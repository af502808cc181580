''' <summary>
''' Carries BolaoId, UsuarioId and a Historico text for finishing a bolao.
''' </summary>
Public Class FinalizarBolao
    Public Property BolaoId As Int64
    Public Property UsuarioId As Int32
    Public Property Historico As String
End Class
