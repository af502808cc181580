' Data object for a movement pattern whose type and AlmoxarifadosId lists are held as single
' strings, with no logic of its own.
Imports Newtonsoft.Json

Public Class PadraoMovimentacaoMaterial
    Public Property PadraoMovimentacaoMaterialId As Integer
    Public Property Nome As String
    ''' <summary>
    ''' New instances start active.
    ''' </summary>
    Public Property Ativo As Boolean = True
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String

    ''' <summary>
    ''' These start empty rather than Nothing, and this class never parses their contents.
    ''' </summary>
    Public Property TiposMovimentacaoMaterialId As String = ""
    Public Property AlmoxarifadosIdOrigem As String = ""
    Public Property AlmoxarifadosIdDestino As String = ""

    Public Property AgenciasPerfil As Boolean = False
    Public Property SubCentrosCustoPerfil As Boolean = False

End Class
