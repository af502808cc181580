''' <summary>
''' Settings for a rifa milhar table: permission flag, stake limits, increment, prize factor and
''' query address, defaulting to False, zero or empty.
''' </summary>
Public Class TabelaRifaMilhar
    Public Shared Function CriarTabelaRifaMilhar() As TabelaRifaMilhar
        Dim result = New TabelaRifaMilhar
        Return result
    End Function

    Public Property Permitido As Boolean = False

    Public Property VlApostaMinima As Decimal = Decimal.Zero

    Public Property VlApostaMaxima As Decimal = Decimal.Zero

    ''' <summary>
    ''' This has no initializer, so it starts at 0.
    ''' </summary>
    Public Property FtPremio As Integer

    Public Property VlIncremento As Decimal = Decimal.Zero

    Public Property VlApostaAConfirmar As Decimal = Decimal.Zero

    Public Property UrlConsultaAposta As String = ""

End Class
