''' <summary>
''' Flattened view of a market together with its modality's name, order and symbol, plus the
''' market's coverage, which defaults to PM as in Mercado.
''' </summary>
Public Class MercadoInfo
    Public Property MercadoId As Integer
    Public Property Nome As String
    Public Property Simbolo As String
    Public Property Ordem As String
    Public Property ModalidadeNome As String
    Public Property ModalidadeOrdem As String
    Public Property ModalidadeSimbolo As String
    Public Property Ativo As Boolean
    Public Property ModalidadeId As Integer
    Public Property TaxaAjusteCotacao As Decimal
    Public Property Cobertura As Mercado.ENCobertura = Mercado.ENCobertura.PM
End Class
