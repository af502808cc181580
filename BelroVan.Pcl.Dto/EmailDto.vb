''' <summary>
''' Wraps a single Email string, which is set to empty on construction.
''' </summary>
Public Class EmailDto
    Public Sub New()
        Me.Email = ""
    End Sub

    Public Property Email As String
End Class
