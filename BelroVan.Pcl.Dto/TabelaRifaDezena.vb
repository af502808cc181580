' Settings for two raffle games, by tens and by hundreds, with the same shape: a permission flag,
' stake bounds, a prize factor, an increment value, an amount awaiting confirmation and a lookup
' URL. Their factories return instances carrying only the declared defaults.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations


Public Class TabelaRifaDezena
  Public Property Permitido As Boolean = False

  Public Shared Function CriarTabelaRifaDezena() As TabelaRifaDezena

    Return New TabelaRifaDezena

  End Function

  Public Property VlApostaMinima As Decimal = 0

  Public Property VlApostaMaxima As Decimal = 0

  ''' <summary>
  ''' A single factor rather than a list of bands; it has no initializer, so it starts at zero.
  ''' </summary>
  Public Property FtPremio As Integer

  Public Property VlIncremento As Decimal = 0

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

End Class

Public Class TabelaRifaCentena
  Public Property Permitido As Boolean = False

  Public Shared Function CriarTabelaRifaCentena() As TabelaRifaCentena

    Return New TabelaRifaCentena

  End Function
  Public Property VlApostaMinima As Decimal = 0

  Public Property VlApostaMaxima As Decimal = 0

  Public Property FtPremio As Integer

  Public Property VlIncremento As Decimal = 0

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

End Class
