''' <summary>
''' Asks for a bet to move to a new status, recording the user and history text, and says whether to
''' refund the customer (False by default).
''' </summary>
Public Class MudancaStatusAposta

    Public Property ApostaId As Long
    Public Property NovoStatus As Aposta.ENStatus
    Public Property UsuarioId As Integer
    Public Property Historico As String

    Public Property ExecutaDevoluçãoAoCliente As Boolean = False


End Class
