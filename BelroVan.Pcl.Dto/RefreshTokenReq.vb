''' <summary>
''' Carries one RefreshToken string, which is empty rather than Nothing on construction.
''' </summary>
Public Class RefreshTokenReq
    Public Sub New()
        RefreshToken = ""
    End Sub
    Public Property RefreshToken As String
End Class
