''' <summary>
''' Lighter holder combining Municipio's key fields with EstadoNome, PaisId and PaisNome.
''' </summary>
Public Class MunicipioInfo
    Public Property MunicipioId As Integer
    Public Property Nome As String = ""
    Public Property EstadoId As String = ""
    Public Property EstadoNome As String = ""
    Public Property PaisId As Integer
    Public Property PaisNome As String = ""
End Class
