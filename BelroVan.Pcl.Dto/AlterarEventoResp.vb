''' <summary>
''' Empty response type with no members, so it carries no data back.
''' </summary>
Public Class AlterarEventoResp
End Class
