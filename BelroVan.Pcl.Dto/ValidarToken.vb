''' <summary>
''' Carries one Token string, which starts empty rather than Nothing.
''' </summary>
Public Class ValidarToken

    Public Property Token As String = ""

End Class
