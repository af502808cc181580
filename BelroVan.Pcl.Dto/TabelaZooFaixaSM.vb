' Sets defaults for a table with four corridas "1234", default "1", minimum one and exactly five
' digits.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaSM
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        ' PermiteSeco and Lado are not assigned here, so both keep what the base class gives them.
        Me.Corridas = "1234"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 5
        Me.SubSelecaoDigitosMaximo = 5

    End Sub

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class
