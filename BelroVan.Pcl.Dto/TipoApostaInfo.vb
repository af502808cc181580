' Reduced bet type shape with only id, name, sigla, active flag and order, under the same JSON
' keys as TipoAposta.
Imports System
Imports Newtonsoft.Json

Public Class TipoApostaInfo
    <JsonProperty("TipoApostaId")>
    Public Property TipoApostaId As Int32

    <JsonProperty("Nome")>
    Public Property Nome As String = ""

    <JsonProperty("Sigla")>
    Public Property Sigla As String = ""

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean = False

    <JsonProperty("Ordem")>
    Public Property Ordem As String = ""

End Class
