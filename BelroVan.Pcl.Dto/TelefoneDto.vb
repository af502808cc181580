''' <summary>
''' Wraps a single Telefone string, which is empty on construction.
''' </summary>
Public Class TelefoneDto
    Public Sub New()
        Me.Telefone = ""
    End Sub

    Public Property Telefone As String
End Class
