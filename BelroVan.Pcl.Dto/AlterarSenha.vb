''' <summary>
''' Holds two password strings, both starting empty rather than Nothing.
''' </summary>
Public Class AlterarSenha
    Public Property SenhaAtual As String = ""
    Public Property NovaSenha As String = ""
End Class
