''' <summary>
''' Asks to retrieve a bet by bet type, locator, reference, agent or pre-sale identifier.
''' </summary>
Public Class RecuperarApostaReq

    Public Property TipoApostaId As Integer
    Public Property Localizador As Long
    Public Property Referencia As String
    Public Property AgenteId As Integer

    Public Property PreVendaId As Long

End Class
