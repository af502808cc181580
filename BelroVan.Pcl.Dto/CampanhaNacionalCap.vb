' Property-only classes describe a campaign, a sale request against one, and the sale result with
' its titles; none holds logic. The request links to a campaign through CampanhaId and uses
' ENModelo from the imported Impressora namespace. The result nests
' VendaCampanhaNacionalCapTituloResp entries and a Slip.
Imports BelroVan.Pcl.Dto.Impressora

Public Class CampanhaNacionalCap
    Public Property ApiUrl As String
    Public Property AffiliateToken As String
    Public Property CampanhaId As Integer
    Public Property Data As DateTime
    Public Property DataInicioVenda As DateTime
    Public Property DataFinalVenda As DateTime
    Public Property Titulo As String
    ''' <summary>
    ''' List properties have no initializer, so they are Nothing until assigned.
    ''' </summary>
    Public Property Premios As List(Of String)
    Public Property Mensagens As List(Of String)
    Public Property Imagem As String
    Public Property VlUnitario As Decimal
    Public Property TxComissao As Decimal
    ''' <summary>
    ''' Nothing here keeps QtdDefault within QtdMinima and QtdMaxima.
    ''' </summary>
    Public Property QtdMinima As Integer
    Public Property QtdMaxima As Integer
    Public Property QtdDefault As Integer
End Class
Public Class VendaCampanhaNacionalCapReq
    Public Property Nsu As String
    Public Property AgenteId As Integer
    Public Property ModeloImpressora As ENModelo
    Public Property CampanhaId As Integer
    Public Property Cpf As String
    Public Property Telefone As String
    Public Property UF As String
    Public Property Municipio As String
    Public Property VlUnitario As Decimal
    Public Property QtdVenda As Integer
    ''' <summary>
    ''' VlTotal is set separately, not derived, so VlUnitario 2.50 and QtdVenda 4 need not yield
    ''' 10.00 here.
    ''' </summary>
    Public Property VlTotal As Decimal

End Class
Public Class VendaCampanhaNacionalCapResp
    Public Property Nsu As String
    Public Property ExternalTickeId As Integer
    Public Property Emissao As DateTime
    Public Property VlUnitario As Decimal
    Public Property QtdVenda As Integer
    Public Property VlTotal As Decimal
    Public Property UrlConsulta As String
    Public Property Titulos As List(Of String)
    Public Property TitulosFull As List(Of VendaCampanhaNacionalCapTituloResp)
    Public Property Slip As Slip
End Class
Public Class VendaCampanhaNacionalCapTituloResp
    Public Property TituloId As String
    Public Property Dezenas As List(Of String)
End Class
