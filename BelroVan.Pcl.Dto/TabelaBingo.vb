''' <summary>
''' Bingo settings that start disabled with automatic payout off and detailed slip on;
''' CriarTabelaBingo returns exactly these defaults.
''' </summary>
Public Class TabelaBingo
    Public Shared Function CriarTabelaBingo() As TabelaBingo
        Return New TabelaBingo()
    End Function
    Public Property Permitido As Boolean = False
    Public Property PagamentoPremioAutomatico As Boolean = False
    Public Property UrlConsultaAposta As String = ""
    Public Property SlipDetalhado As Boolean = True
End Class
