' Plain data object for a material movement. It holds emission and acceptance dates and user ids,
' origin and destination AlmoxarifadoId values, a type id, a cancel flag and a stored total, with
' no logic of its own.
Imports Newtonsoft.Json

Public Class MovimentacaoMaterial
    Public Property MovimentacaoMaterialId As Integer

    ''' <summary>
    ''' These DateTime properties are not nullable, so an unassigned DataAceite reads as
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property DataEmissao As DateTime
    Public Property DataAceite As DateTime

    Public Property UsuarioIdEmissao As Integer
    Public Property UsuarioIdAceite As Integer

    Public Property Historico As String

    Public Property AlmoxarifadoIdOrigem As Integer
    Public Property AlmoxarifadoIdDestino As Integer

    Public Property Cancelado As Boolean

    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String

    Public Property TipoMovimentacaoMaterialId As Integer

    Public Property ValorTotal As Decimal

End Class
