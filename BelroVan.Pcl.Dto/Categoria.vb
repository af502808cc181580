' Holds one category record for JSON exchange through Newtonsoft.Json, each property bound to a
' key of the same name. Text fields start as empty strings and Ativo as False, so keys missing
' from the JSON leave those values rather than Nothing.
Imports System
Imports Newtonsoft.Json
Public Class Categoria

    <JsonProperty("CategoriaId")>
    Public Property CategoriaId As Int32

    <JsonProperty("Nome")>
    Public Property Nome As String = ""

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean = False

    <JsonProperty("Alteracao")>
    Public Property Alteracao As DateTime

    ''' <summary>
    ''' Has no initializer, so it stays Nothing unless the JSON supplies it.
    ''' </summary>
    <JsonProperty("TStamp")>
    Public Property TStamp As Byte()

    <JsonProperty("Observacao")>
    Public Property Observacao As String = ""


    <JsonProperty("Ordem")>
    Public Property Ordem As String = ""

    <JsonProperty("CategoriaIdProvedor")>
    Public Property CategoriaIdProvedor As String = ""

    <JsonProperty("NomeProvedor")>
    Public Property NomeProvedor As String = ""

End Class
