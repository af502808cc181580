''' <summary>
''' Request body for a ping that carries only a Localizacao.
''' </summary>
Public Class CriarPingReq

    Public Property Localizacao As Localizacao

End Class
