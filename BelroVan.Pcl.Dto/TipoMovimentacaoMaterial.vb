' Data object for a movement type. It carries default origin and destination AlmoxarifadoId
' values, a flag for whether each side may be edited, and strings listing the allowed states and
' types for each side.
Imports Newtonsoft.Json

Public Class TipoMovimentacaoMaterial
    Public Property TipoMovimentacaoMaterialId As Integer
    Public Property Nome As String
    ''' <summary>
    ''' Unlike PadraoMovimentacaoMaterial.Ativo, this starts False when not set.
    ''' </summary>
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String


    ''' <summary>
    ''' Both flags start False, so a new instance marks origin and destination as not editable until
    ''' they are set.
    ''' </summary>
    Public Property AlmoxarifadoOrigemEditavel As Boolean = False
    Public Property AlmoxarifadoDestinoEditavel As Boolean = False
    Public Property AlmoxarifadoIdOrigem As Integer
    Public Property AlmoxarifadoIdDestino As Integer

    ''' <summary>
    ''' These start as empty strings, not Nothing, and this class does not interpret their format.
    ''' </summary>
    Public Property AlmoxarifadoOrigemEstadosPossiveis As String = ""
    Public Property AlmoxarifadoDestinoEstadosPossiveis As String = ""
    Public Property AlmoxarifadoOrigemTiposPossiveis As String = ""
    Public Property AlmoxarifadoDestinoTiposPossiveis As String = ""


End Class
