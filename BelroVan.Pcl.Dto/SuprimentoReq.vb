''' <summary>
''' Asks for a decimal amount for a supervisor, agency and user, with an observation and the printer
''' model.
''' </summary>
Public Class SuprimentoReq
    Public Property SupervisorId As Integer
    Public Property AgenciaId As Integer
    Public Property VlSuprimento As Decimal
    Public Property UsuarioId As Integer
    Public Property Observacao As String
    Public Property ModeloImpressora As Impressora.ENModelo
End Class
