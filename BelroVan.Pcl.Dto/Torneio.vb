' Holds one tournament record for JSON exchange, each property bound to a key of the same name.
' Alongside the local id and name it carries the provider's id and name, a header image string and
' the VendaPrevia flag. Text fields default to empty and flags to False.
Imports System
Imports Newtonsoft.Json
Public Class Torneio
    <JsonProperty("TorneioId")>
    Public Property TorneioId As Int32

    <JsonProperty("Nome")>
    Public Property Nome As String = ""

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean = False

    <JsonProperty("Alteracao")>
    Public Property Alteracao As DateTime

    <JsonProperty("TStamp")>
    Public Property TStamp As Byte()

    <JsonProperty("Observacao")>
    Public Property Observacao As String = ""

    <JsonProperty("Ordem")>
    Public Property Ordem As String = ""

    ''' <summary>
    ''' Kept as a String, unlike the Int32 TorneioId, so the provider's identifier passes through as
    ''' text.
    ''' </summary>
    <JsonProperty("TorneioIdProvedor")>
    Public Property TorneioIdProvedor As String = ""

    <JsonProperty("NomeProvedor")>
    Public Property NomeProvedor As String = ""

    <JsonProperty("ImagemHeaderEvento")>
    Public Property ImagemHeaderEvento As String = ""

    <JsonProperty("VendaPrevia")>
    Public Property VendaPrevia As Boolean = False

End Class
