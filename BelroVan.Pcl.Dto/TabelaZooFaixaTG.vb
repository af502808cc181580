' Carries bet limits and a prize factor and matches the DG settings, except that sub-selections
' need at least 3 entries (up to 10, two digits each). Corridas start as "12345" with a minimum of
' 5, and Lado, SubSelecao and Bloco are on. A shared helper labels corridas strings by block.
Option Compare Text

Imports System.ComponentModel.DataAnnotations

Public Class TabelaZooFaixaTG
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"

    Public Overrides Property CorridasDefault As String = "12345"

    Public Overrides Property CorridasMinimo As Integer = 5

    Public Overrides Property SubSelecaoMinimo As Integer = 3

    Public Overrides Property SubSelecaoMaximo As Integer = 10

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2

    Public Overrides Property Lado As Boolean = True

    Public Overrides Property SubSelecao As Boolean = True

    Public Overrides Property Bloco As Boolean = True

    ''' <summary>
    ''' Uses the same rule as the DG helper: length 7 or more gives "B1eB2", otherwise a leading "1"
    ''' gives "B1" and any other first character gives "B2". For example, "45" gives "B2". The
    ''' argument needs to be non-null and non-empty.
    ''' </summary>
    Public Shared Function GetCorridasBlocoLabel(ByVal corridas As String) As String

        If corridas.Length >= 7 Then
            Return "B1eB2"
        ElseIf (corridas.Substring(0, 1) = "1") Then
            Return "B1"
        Else
            Return "B2"
        End If

    End Function

End Class
