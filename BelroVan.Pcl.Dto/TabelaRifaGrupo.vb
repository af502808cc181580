''' <summary>
''' Group raffle settings that start disabled, with minimum, maximum, increment and to-confirm
''' amounts at zero; CriarTabelaRifaGrupo returns these defaults.
''' </summary>
Public Class TabelaRifaGrupo
    Public Shared Function CriarTabelaRifaGrupo() As TabelaRifaGrupo
        Return New TabelaRifaGrupo()
    End Function
    Public Property Permitido As Boolean = False
    Public Property VlApostaMinima As Decimal = 0
    Public Property VlApostaMaxima As Decimal = 0
    Public Property FtPremio As Integer
    Public Property VlIncremento As Decimal = 0
    Public Property VlApostaAConfirmar As Decimal = 0
    Public Property UrlConsultaAposta As String = ""
End Class
