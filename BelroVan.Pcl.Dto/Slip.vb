''' <summary>
''' Pairs a Script string with a printer model that defaults to IDPP350.
''' </summary>
Public Class Slip

    Property ModeloImpressora As Impressora.ENModelo = Impressora.ENModelo.IDPP350
    Property Script As String

End Class
