' Defines a band with five default races and two-digit sub-selections of 5 to 10 entries,
' overriding base defaults, and labels which block a race string covers. Option Compare Text makes
' string comparisons here case-insensitive.
Option Compare Text

Public Class TabelaZooFaixaQUIG
    Inherits TabelaZooFaixaBaseRoot

    Public Property VlApostaMinima As Decimal
    Public Property VlApostaMaxima As Decimal
    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String = "12345"
    Public Overrides Property CorridasDefault As String = "12345"
    Public Overrides Property CorridasMinimo As Integer = 5
    Public Overrides Property SubSelecaoMinimo As Integer = 5
    Public Overrides Property SubSelecaoMaximo As Integer = 10
    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2
    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 2
    Public Overrides Property Lado As Boolean = True
    Public Overrides Property SubSelecao As Boolean = True
    Public Overrides Property Bloco As Boolean = True

    ''' <summary>
    ''' Seven or more characters give both blocks, otherwise the first character decides, e.g.
    ''' "12345" gives "B1" and "67" gives "B2". An empty string throws in Substring.
    ''' </summary>
    Public Shared Function GetCorridasBlocoLabel(corridas As String) As String
        If corridas.Length >= 7 Then
            Return "B1eB2"
        ElseIf corridas.Substring(0, 1) = "1" Then
            Return "B1"
        Else
            Return "B2"
        End If
    End Function
End Class
