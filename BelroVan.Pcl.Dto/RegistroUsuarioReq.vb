''' <summary>
''' Registers a client; the answer is a RegistroUsuarioResp.
''' </summary>
Public Class RegistroUsuarioReq
    Public Property Nome As String = ""
    Public Property Telefone As String = ""
    Public Property Email As String = ""
    Public Property Senha As String = ""
End Class
