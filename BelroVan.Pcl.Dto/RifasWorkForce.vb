' A response holding a RifaWorkForce list with NextOffSet and a TStamp string that defaults to
' empty.
Imports Newtonsoft.Json
Public Class RifasWorkForce
  Public Property Rifas As List(Of RifaWorkForce)
  Public Property NextOffSet As Int32
  Public Property TStamp As String = ""
End Class
