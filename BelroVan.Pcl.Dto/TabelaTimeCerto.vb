' Settings for two games: one with stake bounds and a single prize factor, and a pool game with a
' stake value, a separate Saturday stake, a lookup URL and a default count of numbers.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations


Public Class TabelaTimeCerto
  Public Property Permitido As Boolean = False

  Public Shared Function CriarTabelaTimeCerto() As TabelaTimeCerto

    Return New TabelaTimeCerto

  End Function

  Public Property VlApostaMinima As Decimal = 0

  Public Property VlApostaMaxima As Decimal = 0

  Public Property FtPremio As Integer

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""
End Class

Public Class TabelaBolaoDralero
  Public Property Permitido As Boolean = False

  Public Shared Function CriarTabelaBolaoDralero() As TabelaBolaoDralero

    Return New TabelaBolaoDralero

  End Function

  Public Property VlAposta As Decimal = 0

  Public Property VlApostaSabado As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

  ''' <summary>
  ''' Defaults to ten, the same count the Keno factory sets.
  ''' </summary>
  Public Property QtDezenas As Integer = 10

End Class
