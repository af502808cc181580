''' <summary>
''' Data holder for a phone entry; Tipo defaults to FixoPrincipal, the first of seven ENTipo
''' members, with ordinal zero.
''' </summary>
Public Class Telefone
    Public Property Nome As String = ""
    Public Property Tipo As ENTipo = ENTipo.FixoPrincipal
    Public Property Numero As String = ""
    Public Enum ENTipo
        FixoPrincipal
        FixoSecundario
        CeularPrincipal
        CelularSecundario
        WhatsApp
        ChipM2M
        Chip3G
    End Enum
End Class
