' Carries bet limits and a prize factor with the same sub-selection settings as DG: 2 to 10
' entries of two digits each, with Lado and SubSelecao on. It lowers the corridas minimum and has
' no Bloco override or label helper.
Imports System.ComponentModel.DataAnnotations

Public Class TabelaZooFaixaDGC
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"

    Public Overrides Property CorridasDefault As String = "12345"

    ''' <summary>
    ''' Two is below the five digits of CorridasDefault, so a corridas string shorter than the
    ''' default can still meet this minimum.
    ''' </summary>
    Public Overrides Property CorridasMinimo As Integer = 2

    Public Overrides Property SubSelecaoMinimo As Integer = 2

    Public Overrides Property SubSelecaoMaximo As Integer = 10

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2

    Public Overrides Property SubSelecao As Boolean = True

    Public Overrides Property Lado As Boolean = True

End Class
