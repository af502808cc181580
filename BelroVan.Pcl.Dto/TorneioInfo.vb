' Reduced tournament shape with only id, name, active flag and order, under the same JSON keys as
' Torneio.
Imports System
Imports Newtonsoft.Json
Public Class TorneioInfo
    <JsonProperty("TorneioId")>
    Public Property TorneioId As Int32

    <JsonProperty("Nome")>
    Public Property Nome As String = ""

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean = False

    <JsonProperty("Ordem")>
    Public Property Ordem As String = ""

End Class
