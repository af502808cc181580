' Each class sets its own default rule values on a shared base type, and CotadoZoo holds a number
' paired with a factor. Every constructor calls MyBase.New() first and then assigns the overridden
' auto-properties, so these values replace anything the base constructor wrote through the same
' properties. DDZ and TDZ have identical settings apart from the sub-selection minimum (2 against
' 3), and they share an identical label helper. Under Option Compare Text, the string comparison
' in that helper is done by text comparison rather than by binary comparison.
Option Compare Text

Imports System
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' A variant that allows PermiteSeco and lets runs 1 to 7 be chosen, with "1" as the default and at
''' least one required. The sub-selection digit width is fixed at exactly 2.
''' </summary>
Public Class TabelaZooFaixaDZ
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()
        Me.PermiteSeco = True
        Me.Corridas = "1234567"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2
        Me.Lado = True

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


''' <summary>
''' Starts with all five runs selected, and all five are required. The sub-selection must have 2 to
''' 10 entries of exactly 2 digits each, and Lado, SubSelecao and Bloco are all enabled.
''' </summary>
Public Class TabelaZooFaixaDDZ
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()

        Me.Corridas = "12345"
        Me.CorridasDefault = "12345"
        Me.CorridasMinimo = 5
        Me.SubSelecaoMinimo = 2
        Me.SubSelecaoMaximo = 10
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2
        Me.Lado = True
        Me.SubSelecao = True
        Me.Bloco = True

    End Sub

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String
    Public Overrides Property CorridasMinimo As Integer
    Public Overrides Property SubSelecaoMinimo As Integer
    Public Overrides Property SubSelecaoMaximo As Integer
    Public Overrides Property SubSelecaoDigitosMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMaximo As Integer
    Public Overrides Property Lado As Boolean

    Public Overrides Property SubSelecao As Boolean

    Public Overrides Property Bloco As Boolean

    ''' <summary>
    ''' Length 7 or more gives "B1eB2"; otherwise the first character decides: "1234567" gives
    ''' "B1eB2", "12345" gives "B1" and "345" gives "B2". The default "12345" has length 5, so it
    ''' gives "B1". A null argument fails on Length, and an empty string makes Substring throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function GetCorridasBlocoLabel(corridas As String) As String
        If corridas.Length >= 7 Then Return "B1eB2"
        Return If(corridas.Substring(0, 1) = "1", "B1", "B2")
    End Function

End Class


''' <summary>
''' Matches TabelaZooFaixaDDZ except that SubSelecaoMinimo is 3, so the sub-selection needs 3 to 10
''' two-digit entries.
''' </summary>
Public Class TabelaZooFaixaTDZ
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()

        Me.Corridas = "12345"
        Me.CorridasDefault = "12345"
        Me.CorridasMinimo = 5
        Me.SubSelecaoMinimo = 3
        Me.SubSelecaoMaximo = 10
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2
        Me.Lado = True
        Me.SubSelecao = True
        Me.Bloco = True

    End Sub

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String
    Public Overrides Property CorridasMinimo As Integer
    Public Overrides Property SubSelecaoMinimo As Integer
    Public Overrides Property SubSelecaoMaximo As Integer
    Public Overrides Property SubSelecaoDigitosMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMaximo As Integer
    Public Overrides Property Lado As Boolean

    Public Overrides Property SubSelecao As Boolean

    Public Overrides Property Bloco As Boolean

    ''' <summary>
    ''' This is the same rule as TabelaZooFaixaDDZ.GetCorridasBlocoLabel, so a change to one needs
    ''' the same change in the other: "12" gives "B1", "25" gives "B2", and seven or more characters
    ''' give "B1eB2".
    ''' </summary>
    Public Shared Function GetCorridasBlocoLabel(corridas As String) As String
        If corridas.Length >= 7 Then Return "B1eB2"
        Return If(corridas.Substring(0, 1) = "1", "B1", "B2")
    End Function

End Class

''' <summary>
''' The sub-selection minimum and maximum are both 20, so exactly 20 two-digit entries are required.
''' This class keeps three prize factors (3, 4 and 5) instead of a single FtPremio.
''' </summary>
Public Class TabelaZooFaixaL
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()

        Me.Corridas = "12345"
        Me.CorridasDefault = "12345"
        Me.CorridasMinimo = 5
        Me.SubSelecaoMinimo = 20
        Me.SubSelecaoMaximo = 20
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2

    End Sub

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio3 As Decimal

    Public Property FtPremio4 As Decimal

    Public Property FtPremio5 As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String
    Public Overrides Property CorridasMinimo As Integer
    Public Overrides Property SubSelecaoMinimo As Integer
    Public Overrides Property SubSelecaoMaximo As Integer
    Public Overrides Property SubSelecaoDigitosMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class

''' <summary>
''' Same run settings as TabelaZooFaixaDZ, but the digit width is fixed at 4. It declares no stake
''' limits or prize factor of its own.
''' </summary>
Public Class TabelaZooFaixaMCD
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()

        Me.PermiteSeco = True
        Me.Corridas = "1234567"
        Me.CorridasDefault = "1"
        Me.CorridasMinimo = 1
        Me.SubSelecaoDigitosMinimo = 4
        Me.SubSelecaoDigitosMaximo = 4

    End Sub

    Public Overrides Property PermiteSeco As Boolean
    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String
    Public Overrides Property CorridasMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMaximo As Integer

End Class

''' <summary>
''' Defaults to all five runs but requires only one, and sets SubSelecao off while still fixing the
''' sub-selection at exactly 2 two-digit entries.
''' </summary>
Public Class TabelaZooFaixaGC
    Inherits TabelaZooFaixaBaseRoot

    Public Sub New()
        MyBase.New()

        Me.Corridas = "12345"
        Me.CorridasDefault = "12345"
        Me.CorridasMinimo = 1
        Me.SubSelecaoMinimo = 2
        Me.SubSelecaoMaximo = 2
        Me.SubSelecaoDigitosMinimo = 2
        Me.SubSelecaoDigitosMaximo = 2
        Me.SubSelecao = False

    End Sub

    Public Property VlApostaMinima As Decimal

    Public Property VlApostaMaxima As Decimal

    Public Property FtPremio As Decimal

    Public Overrides Property Corridas As String
    Public Overrides Property CorridasDefault As String
    Public Overrides Property CorridasMinimo As Integer
    Public Overrides Property SubSelecaoMinimo As Integer
    Public Overrides Property SubSelecaoMaximo As Integer
    Public Overrides Property SubSelecaoDigitosMinimo As Integer
    Public Overrides Property SubSelecaoDigitosMaximo As Integer
    Public Overrides Property SubSelecao As Boolean

End Class

Public Class CotadoZoo

    ''' <summary>
    ''' Starts with an empty Numero and a zero Fator, so Detalhe gives "Número:  Fator: 0" until
    ''' they are set.
    ''' </summary>
    Public Sub New()
        Me.Numero = ""
        Me.Fator = 0

    End Sub

    Public Property Numero As String

    Public Property Fator As Integer

    ''' <summary>
    ''' JsonIgnore leaves this derived text out of serialized JSON. For example, Numero "1234" and
    ''' Fator 5 give "Número: 1234 Fator: 5".
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property Detalhe As String
        Get
            Return "Número: " + Numero + " Fator: " + Fator.ToString()
        End Get
    End Property

End Class
