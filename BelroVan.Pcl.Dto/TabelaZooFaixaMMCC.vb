' Sets defaults for a table with six corridas "123456", default "1", minimum one and PermiteSeco
' on.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TabelaZooFaixaMMCC
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()

        Me.PermiteSeco = True
        Me.Corridas = "123456"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 4
        ' A range of 4 to 10 lets a selection hold from four up to ten digits, for example six.
        Me.SubSelecaoDigitosMaximo = 10

    End Sub

    Public Overrides Property PermiteSeco As Boolean
    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String

    Public Overrides Property CorridasMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMinimo As Integer

    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class
