''' <summary>
''' Carries agent, user and client ids, a Decimal amount and an Impressora.ENModelo. There is no
''' constructor, so every property starts at its type default.
''' </summary>
Public Class DepositoClienteReq
    Public Property AgenteId As Int32
    Public Property UsuarioId As Int32
    Public Property Valor As Decimal
    Public Property ClienteId As Int32
    Public Property ModeloImpressora As Impressora.ENModelo
End Class
