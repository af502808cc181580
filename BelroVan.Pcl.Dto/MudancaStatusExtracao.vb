''' <summary>
''' Asks for an extraction to move to NovoStatus, recording the user and history text.
''' </summary>
Public Class MudancaStatusExtracao
    Property ExtracaoId As Long
    Property NovoStatus As Extracao.ENStatus
    Property UsuarioId As Int32
    Property Historico As String
End Class
