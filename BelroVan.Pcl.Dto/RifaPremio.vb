' Describes one prize in Rifa.Premios, holding both a Valor amount and an Objeto text beside Tipo,
' which defaults to Valor.
Imports System
Public Class RifaPremio

    Enum ENTipo
        Valor
        Objeto
    End Enum

    Public Property Premio As String = ""

    Public Property Tipo As ENTipo = ENTipo.Valor

    Public Property Valor As Decimal = 0

    Public Property Objeto As String = ""

    Public Property Numero As String = ""

    Public Property ApostaId As Int64

End Class
