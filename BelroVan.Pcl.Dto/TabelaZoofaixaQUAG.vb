' Configures a QUAG band: Corridas 1 to 5 with all five required, 4 to 10 two-digit
' sub-selections, Lado enabled, and stake limits with a prize factor. GetCorridasBlocoLabel maps
' Corridas to a block label, and Option Compare Text makes its comparison case-insensitive.
Option Compare Text
Public Class TabelaZooFaixaQUAG
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"
    Public Overrides Property CorridasDefault As String = "12345"

    Public Overrides Property CorridasMinimo As Integer = 5

    Public Overrides Property SubSelecaoMinimo As Integer = 4
    Public Overrides Property SubSelecaoMaximo As Integer = 10
    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2

    Public Overrides Property Lado As Boolean = True
    Public Overrides Property SubSelecao As Boolean = True
    Public Overrides Property Bloco As Boolean = True

    'Da observacao Bloco
    'Ex.: 123 -aparece B1
    'Ex.: 4567 --aparece B2
    'Ex.: 1234567 --aparece B1eB2 
    Public Shared Function GetCorridasBlocoLabel(corridas As String) As String
        Dim result As String
        ' An empty string throws at Substring, and Nothing throws at Length. The default "12345"
        ' is shorter than 7 and starts with "1", so it yields B1.
        If corridas.Length >= 7 Then
            result = "B1eB2"
        ElseIf corridas.Substring(0, 1) = "1" Then
            result = "B1"
        Else
            result = "B2"
        End If
        Return result
    End Function

End Class
