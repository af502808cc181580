' Defines BolaoDezenaWorkForce, whose string properties start empty instead of Nothing, and
' BolaoDezenasWorkForceReq, which carries two id lists, OffSet, Rows and a TStamp string.
Imports Newtonsoft.Json
Public Class BolaoDezenaWorkForce
  Public Property Bi As Int64
  Public Property Tit As String = ""
  Public Property Sti As String = ""
  Public Property Ic As String = ""
  Public Property Pi As Int64
  Public Property Rei As Int64
  Public Property Sor As Date
  ''' <summary>
  ''' SorL is recomputed from Sor on each read through Utils.DateServer2Local and kept out of JSON,
  ''' so only Sor is serialized.
  ''' </summary>
  <JsonIgnore()>
  Public ReadOnly Property SorL As Date
    Get
      Return Utils.DateServer2Local(Sor)
    End Get
  End Property
  ''' <summary>
  ''' A new instance starts as Fechado unless deserialized JSON supplies St.
  ''' </summary>
  Public Property St As BolaoDezena.ENStatus = BolaoDezena.ENStatus.Fechado
  Public Property VlB As Decimal
  Public Property QtD As Int32
  Public Property VlG As Decimal
  Public Property VlP As Decimal
  Public Property Ord As String = ""
  Public Property Off As Int32 = 0
  Public Property Tc As Boolean = False
End Class
Public Class BolaoDezenasWorkForceReq
  Public Property BolaoDezenas As List(Of Int64)
  Public Property PracasRifa As List(Of Int32)
  Public Property OffSet As Int32
  Public Property Rows As Int32
  Public Property TStamp As String = ""
End Class
