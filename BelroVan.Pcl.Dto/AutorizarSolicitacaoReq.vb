''' <summary>
''' The same fields as AprovarSolicitacaoReq plus a Nivel number, with the outcome held in the
''' Autorizado flag.
''' </summary>
Public Class AutorizarSolicitacaoReq
    Public Property SolicitacaoId As Int32
    Public Property Nivel As Int32
    Public Property UsuarioId As Int32
    Public Property Historico As String
    Public Property Autorizado As Boolean
End Class
