' Representante record plus its RepresentanteInfo view, which adds the Nome and OperadoraNome
' strings. Both carry the same Ids, two ContaTesouraria ids and the nested ENTipo classification.
Imports System.ComponentModel.DataAnnotations
Public Class Representante

    ''' <summary>
    ''' Geral is the zero value, so an unset Tipo already reads as Geral even without the
    ''' initializers below.
    ''' </summary>
    Public Enum ENTipo
        Geral
        Terceiro
    End Enum


    Public Property RepresentanteId As Integer
    ''' <summary>
    ''' New Representante objects start active; RepresentanteInfo has no such default, so its Ativo
    ''' starts False.
    ''' </summary>
    Public Property Ativo As Boolean = True
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String
    Public Property ContaTesourariaId As Integer
    Public Property ContaTesourariaVinculadaId As Integer
    Public Property Tipo As ENTipo = ENTipo.Geral
    Public Property OperadoraId As Integer
End Class

Public Class RepresentanteInfo
    Public Property RepresentanteId As Integer
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String
    Public Property ContaTesourariaId As Integer
    Public Property ContaTesourariaVinculadaId As Integer
    Public Property Tipo As Representante.ENTipo = Representante.ENTipo.Geral
    Public Property Nome As String
    Public Property OperadoraId As Integer
    Public Property OperadoraNome As String
End Class
