''' <summary>
''' Returns both tokens, set to empty rather than Nothing, plus a Detalhe that starts unset.
''' </summary>
Public Class AuthRespWebPublicUser
    Public Sub New()
        AuthToken = ""
        RefreshToken = ""
    End Sub
    Public Property AuthToken As String
    Public Property RefreshToken As String
    Public Property Detalhe As DetalhesWebPublicUser
End Class
