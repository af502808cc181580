''' <summary>
''' Holds the details of one bet record as plain properties: ids, Emissao date, type, amounts and
''' status. The constructor sets Status to an empty string, so a new instance never starts with
''' Nothing there.
''' </summary>
Public Class ApostaInfoII

    Public Sub New()
        Status = ""
    End Sub

    Public Property ModalidadeTitulo As String
    Public Property ApostaId As Long
    Public Property Localizador As Long
    Public Property Emissao As Date
    Public Property TipoAposta As String
    Public Property Finalizadora As String
    Public Property VlApostaBruta As Decimal
    Public Property TxPremioCotado As Decimal
    Public Property VlPremioMaximo As Decimal
    Public Property Status As String 'nao usar. somente por compatibilidade. Utilize StatusId no lugar
    Public Property StatusId As Aposta.ENStatus
    Public Property VlPremio As Decimal
End Class
