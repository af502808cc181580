' Holds defaults for one table type: the constructor sets seven corridas "1234567" with "1" as
' default, a minimum of one, exactly three digits, PermiteSeco on and Lado off, all kept in the
' overriding properties.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaC
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        Me.PermiteSeco = True
        Me.Corridas = "1234567"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        ' Minimum and maximum are both 3, so a selection has exactly three digits.
        Me.SubSelecaoDigitosMinimo = 3
        Me.SubSelecaoDigitosMaximo = 3
        Me.Lado = False

    End Sub

    Public Overrides Property PermiteSeco As Boolean

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

    Public Overrides Property Lado As Boolean

End Class
