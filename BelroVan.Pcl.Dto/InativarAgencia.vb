''' <summary>
''' Request from UsuarioId to inactivate an agency, with RoteiroId, a note and ByPassSaldo, which is
''' off by default.
''' </summary>
Public Class InativarAgencia
    Public Property AgenciaId As Integer
    Public Property UsuarioId As Integer
    Public Property ByPassSaldo As Boolean = False
    Public Property RoteiroId As Integer
    Public Property Observacao As String = ""
End Class
