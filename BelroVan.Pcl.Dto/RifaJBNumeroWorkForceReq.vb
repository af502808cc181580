''' <summary>
''' Sends only a GrupoRifa string, which stays empty until it is set.
''' </summary>
Public Class RifaJBNumeroWorkForceReq
    Public Sub New()
        GrupoRifa = ""
    End Sub

    Public Property GrupoRifa As String
End Class
