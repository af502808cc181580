''' <summary>
''' Asks to move a decimal Valor from a source user and treasury account to a destination user and
''' account, with a Finalizadora id, text fields and a printer model.
''' </summary>
Public Class TransferenciaReq
    Public Property UsuarioId As Integer
    Public Property UsuarioDestinoId As Integer
    Public Property ContaTesourariaId As Integer
    Public Property ContaTesourariaDestinoId As Integer
    Public Property FinalizadoraId As Integer
    Public Property Valor As Decimal
    Public Property Historico As String = ""
    ''' <summary>
    ''' Referencia and Tag have no initializers and start as Nothing, unlike Historico and
    ''' Observacao.
    ''' </summary>
    Public Property Referencia As String
    Public Property Tag As String
    Public Property ModeloImpressora As Impressora.ENModelo
    ''' <summary>
    ''' The explicit False is the same as the Boolean default, so a caller that omits it gets False.
    ''' </summary>
    Public Property PermitirSemSaldo As Boolean = False
    Public Property Observacao As String = ""
End Class
