' Uses the same defaults as the C table except that the digit range is open: at least 3 and up to
' 10 digits, with seven corridas "1234567", default "1", and PermiteSeco on.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaCC
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        ' Lado is not assigned here, so it keeps whatever the base class gives it.
        Me.PermiteSeco = True
        Me.Corridas = "1234567"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 3
        Me.SubSelecaoDigitosMaximo = 10

    End Sub

    Public Overrides Property PermiteSeco As Boolean

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class
