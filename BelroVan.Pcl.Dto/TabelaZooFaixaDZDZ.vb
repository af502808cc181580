''' <summary>
''' Configures a DZDZ band with Corridas 1 to 6 and default "1". Sub-selection digits range from 2
''' to 10.
''' </summary>
Public Class TabelaZooFaixaDZDZ
    Inherits TabelaZooFaixaBaseRoot
    Public Overrides Property Corridas As String = "123456"
    Public Overrides Property CorridasDefault As String = "1"
    Public Overrides Property CorridasMinimo As Integer = 1

    Public Overrides Property SubSelecaoDigitosMinimo As Integer = 2

    Public Overrides Property SubSelecaoDigitosMaximo As Integer = 10
End Class
