''' <summary>
''' Bundles agent and user ids, a decimal value, a phone and a printer model.
''' </summary>
Public Class DepositoFantasyReq
    Property AgenteId As Int32
    Property UsuarioId As Int32
    Property Valor As Decimal
    Property Telefone As String
    Property ModeloImpressora As Impressora.ENModelo
End Class
