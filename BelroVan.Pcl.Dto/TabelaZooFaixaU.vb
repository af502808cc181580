' Sets defaults for a table with seven corridas "1234567", default "1", minimum one, PermiteSeco
' on and exactly one digit, the fewest digits of these tables.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaU
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        Me.PermiteSeco = True
        Me.Corridas = "1234567"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 1
        Me.SubSelecaoDigitosMaximo = 1

    End Sub

    Public Overrides Property PermiteSeco As Boolean

    ''' <summary>
    ''' Like C, G and M, this table adds bet limits and FtPremio, which start at zero until
    ''' assigned.
    ''' </summary>
    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class
