' Carries bet limits and a prize factor. The overrides set corridas to "12345" with a minimum of 5
' and turn ValeVolta on. Lado, SubSelecao and Bloco stay at their base values.
Imports System.ComponentModel.DataAnnotations

Public Class TabelaZooFaixaP
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"
    Public Overrides Property CorridasDefault As String = "12345"

    Public Overrides Property CorridasMinimo As Integer = 5
    Public Overrides Property SubSelecaoMinimo As Integer = 2
    ''' <summary>
    ''' This equals SubSelecaoMinimo, so the sub-selection count is fixed at exactly two entries of
    ''' two digits each.
    ''' </summary>
    Public Overrides Property SubSelecaoMaximo As Integer = 2
    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2
    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2
    Public Overrides Property ValeVolta As Boolean = True

End Class
