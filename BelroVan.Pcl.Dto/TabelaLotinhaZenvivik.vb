''' <summary>
''' Bet settings that start disabled; CriarTabelaLotinhaZenvivik starts Faixas as an empty list,
''' while the plain constructor leaves it Nothing.
''' </summary>
Public Class TabelaLotinhaZenvivik
    Public Shared Function CriarTabelaLotinhaZenvivik() As TabelaLotinhaZenvivik
        Return New TabelaLotinhaZenvivik() With {.Faixas=new List(Of FaixaLotinhaZenvivik)()}
    End Function
    Public Property Permitido As Boolean = False
    Public Property VlApostaMinima As Decimal = 0
    Public Property Faixas As List(Of FaixaLotinhaZenvivik)
    Public Property VlApostaAConfirmar As Decimal = 0
    Public Property UrlConsultaAposta As String = ""
End Class
