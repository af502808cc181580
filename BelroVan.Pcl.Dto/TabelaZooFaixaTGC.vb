' Carries bet limits and a prize factor and, like TG, needs 3 to 10 two-digit sub-selections. It
' lowers the corridas minimum and turns ValeVolta on alongside Lado and SubSelecao. It has no
' Bloco override or label helper.
Imports System.ComponentModel.DataAnnotations

Public Class TabelaZooFaixaTGC
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"

    Public Overrides Property CorridasDefault As String = "12345"

    ''' <summary>
    ''' Three is below the five digits of the default, so a shorter corridas string can still meet
    ''' this minimum.
    ''' </summary>
    Public Overrides Property CorridasMinimo As Integer = 3

    Public Overrides Property SubSelecaoMinimo As Integer = 3

    Public Overrides Property SubSelecaoMaximo As Integer = 10

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2

    Public Overrides Property SubSelecao As Boolean = True

    Public Overrides Property Lado As Boolean = True

    Public Overrides Property ValeVolta As Boolean = True

End Class
