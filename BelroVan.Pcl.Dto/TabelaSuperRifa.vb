''' <summary>
''' A fixed stake with main and secondary prize amounts, and a Decimal FtPremio, unlike the Integer
''' factors elsewhere.
''' </summary>
Public Class TabelaSuperRifa
    Public Shared Function CriarTabelaSuperRifa() As TabelaSuperRifa
        Return New TabelaSuperRifa()
    End Function
    Public Property Permitido As Boolean = False
    Public Property VlAposta As Decimal = 0
    Public Property VlPremioPrincipal As Decimal
    Public Property VlPremioSecundario As Decimal
    Public Property FtPremio As Decimal
    Public Property UrlConsultaAposta As String = ""
End Class
