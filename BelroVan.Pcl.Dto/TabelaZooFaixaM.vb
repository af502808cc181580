' Sets defaults for a table with six corridas "123456", default "1", minimum one, exactly four
' digits and PermiteSeco on, and Lado is left to the base class.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaM
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        Me.PermiteSeco = True
        Me.Corridas = "123456"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 4
        Me.SubSelecaoDigitosMaximo = 4

    End Sub

    ''' <summary>
    ''' The bet limits and FtPremio are declared in this class rather than overridden, and they
    ''' start at zero until set.
    ''' </summary>
    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property PermiteSeco As Boolean
    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class
