''' <summary>
''' Settings for a lotinha table: permission flag, minimum stake, prize bands and query address.
''' </summary>
Public Class TabelaLotinha

    Public Shared Function CriarTabelaLotinha() As TabelaLotinha
        ' Unlike plain New, this leaves Faixas as an empty list instead of Nothing.
        Dim result = New TabelaLotinha With {.Faixas = New List(Of FaixaLotinha)}
        Return result
    End Function

    Public Property Permitido As Boolean = False

    Public Property VlApostaMinima As Decimal = Decimal.Zero

    Public Property Faixas As List(Of FaixaLotinha)

    Public Property VlApostaAConfirmar As Decimal = Decimal.Zero

    Public Property UrlConsultaAposta As String = ""

End Class
