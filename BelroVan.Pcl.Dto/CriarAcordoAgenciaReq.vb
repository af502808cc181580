''' <summary>
''' Creates a debt agreement (AgenciaDetalheAcordo) for an agency.
''' </summary>
Public Class CriarAcordoAgenciaReq
    Public Property SupervisorId As Integer
    Public Property AgenciaId As Integer
    Public Property Inicio As Date
    ''' <summary>
    ''' Frequencia, Historico and Observacao start as empty strings, so an unset one is sent as ""
    ''' rather than Nothing.
    ''' </summary>
    Public Property Frequencia As String = ""
    Public Property VlNegociado As Decimal
    Public Property VlParcela As Decimal
    Public Property Historico As String = ""
    Public Property UsuarioId As Integer
    Public Property Observacao As String = ""
    Public Property VlSaldoHistorico As Decimal
    Public Property ModeloImpressora As Impressora.ENModelo
End Class

''' <summary>
''' Answer to CriarAcordoAgenciaReq: the new agreement's id together with a Slip.
''' </summary>
Public Class CriarAcordoAgenciaResp
    Public Property AcordoAgenciaId As Long
    Public Property Slip As Slip
End Class
