' Holds the minimum and maximum bet values and a prize factor, and overrides
' TabelaZooFaixaBaseRoot settings. Corridas start as "12345" with a minimum of 5. Sub-selections
' allow 2 to 10 entries of exactly two digits each. Lado, SubSelecao and Bloco are on. A shared
' helper turns a corridas string into a block label.
Option Compare Text

Imports System.ComponentModel.DataAnnotations

Public Class TabelaZooFaixaDG
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"

    Public Overrides Property CorridasDefault As String = "12345"

    Public Overrides Property CorridasMinimo As Integer = 5

    Public Overrides Property SubSelecaoMinimo As Integer = 2

    Public Overrides Property SubSelecaoMaximo As Integer = 10

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2

    Public Overrides Property Lado As Boolean = True

    Public Overrides Property SubSelecao As Boolean = True

    Public Overrides Property Bloco As Boolean = True

    ''' <summary>
    ''' A string of seven or more characters gives "B1eB2". Otherwise the first character decides,
    ''' so "12345" gives "B1" and "678" gives "B2". The argument must be non-null and non-empty
    ''' because its first character is read.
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
