' Describes a market with its name, symbol, ordering, modality, quote adjustment rates, coverage
' and odds, and derives a coverage value from a market id.
Imports System.ComponentModel.DataAnnotations
Public Class Mercado
    Public Enum ENCobertura
        PM = 0
        AV = 1
        Todas = 2
    End Enum
    Public Property MercadoId As Integer
    Public Property Nome As String
    Public Property Simbolo As String
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String
    Public Property Ordem As String
    Public Property ModalidadeId As Integer
    Public Property TaxaAjusteCotacao As Decimal
    ''' <summary>
    ''' Defaults to PM; GetCobertura derives the value from an id instead.
    ''' </summary>
    Public Property Cobertura As ENCobertura = ENCobertura.PM
    Public Property MercadoIdProvedor As String
    Public Property DetalhaFaixa As Boolean = False
    Public Property Pendente As Boolean  = True
    Public Property Odds As List(Of MercadoOdd)
    Public Property DisparoAjusteCotacao As Decimal
    Public Property Grupos As String
    Public Property TaxaMaximaCotacao As Decimal
    
    ''' <summary>
    ''' Picks coverage only from the id's range: ids below 10000, including zero and negatives, give
    ''' PM, and 10000 or more give AV, so 9999 yields PM and 10000 yields AV; Todas is never
    ''' returned.
    ''' </summary>
    Public Shared Function GetCobertura(mercadoid As Integer) As ENCobertura
        Dim c As ENCobertura
        If mercadoid < 10000 Then
            c = ENCobertura.PM
        Else
            c = ENCobertura.AV
        End If
        Return c
    End Function
End Class
