''' <summary>
''' Returns a new AuthToken and RefreshToken, both initialised to empty strings.
''' </summary>
Public Class RefreshTokenResp
    Public Sub New()
        AuthToken = ""
        RefreshToken = ""
    End Sub
    Public Property AuthToken As String
    Public Property RefreshToken As String
End Class
