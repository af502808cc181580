' Holds update payloads: Rs as an Int64-keyed map of string lists, or a RifaWorkForce list.
Imports Newtonsoft.Json
Public Class AtualizacaoRifasNumeroWorkForce
  Public Property Rs As Dictionary(Of Int64, List(Of String))
End Class
Public Class AtualizacaoRifasWorkForce
  Public Property Rs As List(Of RifaWorkForce)
End Class
