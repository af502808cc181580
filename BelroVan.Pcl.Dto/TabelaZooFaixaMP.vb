' Extends a shared base table with stake bounds and seven prize factors, and gives fixed values to
' the base's run and digit-selection settings.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations


Public Class TabelaZooFaixaMP : Inherits TabelaZooFaixaBaseRoot

  Public Property VlApostaMinima As Decimal

  Public Property VlApostaMaxima As Decimal

  Public Property FtPremio1 As Decimal

  Public Property FtPremio2 As Decimal

  Public Property FtPremio3 As Decimal

  Public Property FtPremio4 As Decimal

  Public Property FtPremio5 As Decimal

  Public Property FtPremio6 As Decimal

  Public Property FtPremio7 As Decimal

  Public Overrides Property Corridas As String = "12345"

  Public Overrides Property CorridasDefault As String = "12345"

  Public Overrides Property CorridasMinimo As Integer = 1

  ''' <summary>
  ''' Equal minimum and maximum leave four as the only allowed value.
  ''' </summary>
  Public Overrides Property SubSelecaoDigitosMinimo As Integer = 4

  Public Overrides Property SubSelecaoDigitosMaximo As Integer = 4

End Class
