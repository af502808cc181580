''' <summary>
''' Asks to move a bolao to NovoStatus, with UsuarioId and Historico.
''' </summary>
Public Class MudancaStatusBolao

    Public Property BolaoId As Int64
    Public Property NovoStatus As Bolao.ENStatus
    Public Property UsuarioId As Int32
    Public Property Historico As String
End Class
