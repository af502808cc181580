''' <summary>
''' Configures an MD band with Corridas 1 to 7, default "1" and seco allowed. Its digit minimum and
''' maximum are both 4.
''' </summary>
Public Class TabelaZooFaixaMD
    Inherits TabelaZooFaixaBaseRoot

    Public Overrides Property PermiteSeco As Boolean = True
    Public Overrides Property Corridas As String = "1234567"
    Public Overrides Property CorridasDefault As String = "1"

    Public Overrides Property CorridasMinimo As Integer = 1

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 4

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 4
End Class
