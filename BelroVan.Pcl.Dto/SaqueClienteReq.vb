''' <summary>
''' Carries client, agent and user ids, an amount, a printer model and two Boolean options. The
''' constructor sets Forcado and Direto to False, the same as their defaults.
''' </summary>
Public Class SaqueClienteReq
    Public Sub New()
        Forcado = False
        Direto = False
    End Sub

    Public Property ClienteId As Int32
    Public Property AgenteId As Int32
    Public Property UsuarioId As Int32
    Public Property Valor As Decimal
    Public Property Forcado As Boolean
    Public Property Direto As Boolean
    Public Property ModeloImpressora As Impressora.ENModelo

End Class
