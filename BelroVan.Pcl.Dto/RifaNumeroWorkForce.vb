' The response carries a list of Faixas; the request names a RifaId and a Status that defaults to
' Disponivel.
Imports Newtonsoft.Json
Public Class RifaNumeroWorkForce
  Public Property Faixas As List(Of RifaNumeroWorkForceFaixa)
End Class
Public Class RifaNumeroWorkForceFaixa
  Public Property S As RifaNumero.ENStatus
  Public Property I As Int32
  Public Property F As Int32
End Class
Public Class RifaNumeroWorkForceReq
  Public Property RifaId As Int64
  Public Property Status As RifaNumero.ENStatus = RifaNumero.ENStatus.Disponivel
End Class
