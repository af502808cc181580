''' <summary>
''' Plain data carriers that pair requests with responses for issuing a client voucher and for
''' withdrawing an amount against a voucher. A third request carries a timestamp string, an agent id
''' and a list of extraction ids. Each response returns identifiers and dates with a Slip, and both
''' voucher requests name an Impressora.ENModelo.
''' </summary>
Public Class EmitirVoucherClienteReq
    Public Property AgenciaId As Integer
    Public Property AgenteId As Integer
    Public Property UsuarioId As Integer
    Public Property VlEmissao As Decimal
    ''' <summary>
    ''' Nomeado defaults to False when the sender leaves it unset.
    ''' </summary>
    Public Property Nomeado As Boolean = False
    Public Property Referencia As String
    Public Property ClienteId As Integer
    Public Property ModeloImpressora As Impressora.ENModelo
End Class

Public Class EmitirVoucherClienteResp
    Public Property VoucherId As Long
    Public Property Localizador As Long
    Public Property Emissao As Date
    Public Property Validade As Date
    Public Property Slip As Slip
End Class

Public Class SaqueVoucherReq
    ''' <summary>
    ''' VoucherId is a Long, matching the VoucherId returned by EmitirVoucherClienteResp.
    ''' </summary>
    Public Property VoucherId As Long
    Public Property AgenteId As Integer
    Public Property VlSaque As Decimal
    Public Property UsuarioId As Integer
    Public Property Observacao As String
    Public Property ModeloImpressora As Impressora.ENModelo
End Class

Public Class SaqueVoucherResp
    Public Property SaqueVoucherId As Long
    Public Property VoucherId As Long
    Public Property Emissao As Date
    Public Property Slip As Slip
End Class

Public Class ExtracoesWorkForceReq
    ''' <summary>
    ''' Held as a String rather than a Date, so its format is not checked here.
    ''' </summary>
    Public Property TStampExtracoes As String = ""
    Public Property AgenteId As Integer = 0
    Public Property Extracoes As List(Of Long)
    ''' <summary>
    ''' TStampExtracoes and AgenteId start as "" and 0, but Extracoes stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Public Property ToleranciaExtracaoMinutos As Integer = 0
End Class
