''' <summary>
''' One line within ApostaInfoIIBO: an event's id, name, status, start and result, plus a Placar
''' string, a line result and points. Sequencia here is Long, while the sibling detail types use
''' Integer.
''' </summary>
Public Class ApostaInfoIIBODetalhe

    Public Property Sequencia As Long

    Public Property EventoId As Long
    Public Property EventoNome As String
    Public Property EventoStatus As String
    Public Property EventoInicioEvento As Date
    Public Property EventoResultado As String

    Public Property Placar As String

    Public Property Resultado As String

    Public Property Pontos As Integer

End Class
