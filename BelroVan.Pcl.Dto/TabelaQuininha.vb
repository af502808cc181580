' Holds bet-table settings plus a FaixaQuininha list; build through CriarTabelaQuininha to get a
' usable list.
Imports System.Collections.Generic

Public Class TabelaQuininha
    
    Public Property Permitido As Boolean = False

    Public Property VlApostaMinima As Decimal = 0

    ''' <summary>
    ''' No initializer, so New leaves this Nothing.
    ''' </summary>
    Public Property Faixas As List(Of FaixaQuininha)

    Public Property VlApostaMaxima As Decimal = 0

    Public Property VlApostaAConfirmar As Decimal = 0

    Public Property UrlConsultaAposta As String = ""

    ''' <summary>
    ''' Gives an empty Faixas list, so callers can Add without a null check.
    ''' </summary>
    Public Shared Function CriarTabelaQuininha() As TabelaQuininha
        Dim ocupada As New TabelaQuininha()
        ocupada.Faixas = New List(Of FaixaQuininha)
        Return ocupada
    End Function

End Class
