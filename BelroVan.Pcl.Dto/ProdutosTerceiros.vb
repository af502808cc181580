''' <summary>
''' Wraps a list of CampanhaNacionalCap items; the list starts as Nothing, not empty.
''' </summary>
Public Class ProdutosTerceiros
    Public Property CampanhasNacionalCap As List(Of CampanhaNacionalCap)
End Class
