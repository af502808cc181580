' Holds bet-table settings plus a FaixaSeninha list; build through CriarTabelaSeninha to get a
' usable list.
Imports System.Collections.Generic

Public Class TabelaSeninha
    
    Public Property Permitido As Boolean = False

    Public Property VlApostaMinima As Decimal = 0

    ''' <summary>
    ''' No initializer, so New leaves this Nothing.
    ''' </summary>
    Public Property Faixas As List(Of FaixaSeninha)

    Public Property VlApostaMaxima As Decimal = 0

    Public Property VlApostaAConfirmar As Decimal = 0

    Public Property UrlConsultaAposta As String = ""

    ''' <summary>
    ''' Gives an empty Faixas list, so callers can Add without a null check.
    ''' </summary>
    Public Shared Function CriarTabelaSeninha() As TabelaSeninha
        Dim ocupada As New TabelaSeninha()
        ocupada.Faixas = New List(Of FaixaSeninha)
        Return ocupada
    End Function

End Class
