' Sets defaults for a table with five corridas "12345", default "1", minimum one, exactly two
' digits and PermiteSeco on, and it is the only table here that sets Lado to True.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaG
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        Me.PermiteSeco = True
        Me.Corridas = "12345"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2
        Me.Lado = True

    End Sub

    Public Overrides Property PermiteSeco As Boolean

    ''' <summary>
    ''' These three decimals are declared in this class rather than overridden, and the constructor
    ''' leaves them at zero.
    ''' </summary>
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
