''' <summary>
''' Request shapes for closing a raffle or moving it to a new Rifa.ENStatus, each recording the user
''' and a history note.
''' </summary>
Public Class FinalizarRifa
    Public Property RifaId As Long
    Public Property UsuarioId As Integer
    Public Property Historico As String
End Class

Public Class MudancaStatusRifa
    Public Property RifaId As Long
    Public Property NovoStatus As Rifa.ENStatus
    Public Property UsuarioId As Integer
    Public Property Historico As String
End Class
