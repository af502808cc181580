' Gives each modality's range a common shape: a string of race digits (Corridas) plus limits and
' flags that derived classes override. The count, last race and block split are all derived from
' that one Corridas string, so they change whenever it does.
Imports Newtonsoft.Json

Public MustInherit Class TabelaZooFaixaBaseRoot

#Region " Consts "
    Public MustOverride Property CorridasDefault() As String
    Public MustOverride Property Corridas() As String
    Public MustOverride Property SubSelecaoDigitosMinimo As Integer
    Public MustOverride Property SubSelecaoDigitosMaximo As Integer
#End Region

#Region " Construtor "
    Protected Sub New()
    End Sub
#End Region

#Region " Propriedades "

    Public Property Permitido As Boolean = True

#Region " Corridas "
    ''' <summary>
    ''' Computed from Corridas and marked JsonIgnore, so it is never written to JSON and never read
    ''' back from it.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property CorridasMaximo As Integer
        Get
            Return Corridas.Length
        End Get
    End Property
    Public MustOverride Property CorridasMinimo As Integer
#End Region

#Region " caracteristicas "
    Public Overridable Property PermiteSeco() As Boolean = False
    Public Overridable Property ValeVolta() As Boolean = False
    Public Overridable Property Lado() As Boolean = False
    Public Overridable Property Bloco() As Boolean = False
#End Region

#Region " Complemento "
    Public Overridable Property Complemento() As String = ""
    Public Overridable Property SelecaoMaximox() As Integer = 50
#End Region

#Region " SubSelecao "
    Public Overridable Property SubSelecao() As Boolean = False
    Public Overridable Property SubSelecaoMinimo() As Integer = 1
    Public Overridable Property SubSelecaoMaximo() As Integer = 1
#End Region

#End Region

#Region " Funçoes "
    ''' <summary>
    ''' A "0" anywhere in Corridas makes the last race "10", for example "1234567890" gives "10".
    ''' Otherwise the last character is returned, so "12345" gives "5". An empty Corridas makes
    ''' Substring get a start index of -1 and throw.
    ''' </summary>
    Function getLastCorrida() As String

        If Corridas.Contains("0") Then
            Return "10"
        Else
            Return Corridas.Substring(Corridas.Length() - 1, 1)
        End If

    End Function
#End Region

#Region " Blocos "
    Public Function GetBlocos() As List(Of TabelaZooFaixaBloco)
        Dim RetVal As New List(Of TabelaZooFaixaBloco)

        ' For ten or more digits, CInt rounds the floating half with banker's rounding. So
        ' "1234567890" splits into "12345" and "67890", while an 11-digit string has 5.5 rounded
        ' to 6, giving B1 six digits. The combined block covers both halves and so carries factor
        ' 2.
        If Corridas.Length >= 10 Then
            ' Tem blocos

            Dim tamparte As Integer = CInt(Corridas.Length / 2)
            RetVal.Add(New TabelaZooFaixaBloco("B1", Corridas.Substring(0, tamparte), 1))
            RetVal.Add(New TabelaZooFaixaBloco("B2", Corridas.Substring(tamparte), 1))
            RetVal.Add(New TabelaZooFaixaBloco("B1eB2", Corridas, 2))

        Else
            ' Não tem
            RetVal.Add(New TabelaZooFaixaBloco("B1", Corridas, 1))
        End If

        Return RetVal

    End Function

    Public Class TabelaZooFaixaBloco

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the block label, its race digits and a multiplier, which GetBlocos sets to 1 for a
        ''' single half and 2 for both halves.
        ''' </summary>
        Public Sub New(bloco As String, corridas As String, fator As Integer)
            Me.Bloco = bloco
            Me.Corridas = corridas
            Me.Fator = fator
        End Sub

        Public Property Bloco() As String
        Public Property Corridas() As String
        Public Property Fator() As Integer
    End Class

#End Region

End Class
