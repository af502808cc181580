' Defines JSON data shapes around BolaoWorkForce. A base record is extended by a subclass that
' adds BolaoEventoWorkForce and BolaoPremioWorkForce lists, and there are update and paged
' response wrappers plus a request with two load flags. ModalidadeEvento groups CategoriaEvento
' and TorneioEvento lists under two CoberturaEvento fields. Properties holding local times are
' computed and excluded from serialization.
Imports Newtonsoft.Json
Public Class AtualizacaoBoloesWorkForce
  Public Property Bs As List(Of BolaoWorkForce)
End Class
Public Class BolaoBaseWorkForce
  Public Property Bi As Int64
  Public Property Mi As Int32
  Public Property No As String = ""
  Public Property Pi As Int64
  Public Property Ic As String = ""
  Public Property Qe As Int32
  Public Property St As Bolao.ENStatus = Bolao.ENStatus.Fechado
  Public Property Rei As Int64
  Public Property Ini As Date
  ''' <summary>
  ''' IniL is converted from Ini on every read and never stored; JsonIgnore keeps it out of the
  ''' payload.
  ''' </summary>
  <JsonIgnore()>
  Public ReadOnly Property IniL As Date
    Get
      Return Utils.DateServer2Local(Ini)
    End Get
  End Property
  Public Property VlB As Decimal
  Public Property VlG As Decimal
  Public Property Ord As String = ""
  Public Property Tc As Boolean = False
  Public Property TxR As Decimal
End Class
Public Class BolaoEventoWorkForce
  Public Property EI As Int64
  Public Property St As BolaoEvento.ENStatus = BolaoEvento.ENStatus.Valido
  Public Property Ft As Int32 = 0
  Public Property No As String = ""
  Public Property Ini As Date
  ''' <summary>
  ''' Ics is left as Nothing until it is assigned or deserialized, so readers must check it before
  ''' iterating.
  ''' </summary>
  Public Property Ics As List(Of String)
  <JsonIgnore()>
  Public ReadOnly Property IniL As Date
    Get
      Return Utils.DateServer2Local(Ini)
    End Get
  End Property
End Class
''' <summary>
''' BolaoWorkForce adds Evs and Prs to the base fields; both stay Nothing when the JSON omits them.
''' </summary>
Public Class BolaoWorkForce
  Inherits BolaoBaseWorkForce
  Public Property Evs As List(Of BolaoEventoWorkForce)
  Public Property Prs As List(Of BolaoPremioWorkForce)
End Class
Public Class BolaoPremioWorkForce
  Public Property Pr As String = ""
  Public Property Perc As Decimal = 0
  Public Property Valor As Decimal = 0
End Class
Public Class BoloesWorkForce
  Public Property Boloes As List(Of BolaoWorkForce)
  Public Property NextOffSet As Int32
  Public Property TStamp As String = ""
End Class
Public Class BoloesWorkForceReq
  Public Property Boloes As List(Of Int64)
  Public Property PracasRifa As List(Of Int32)
  Public Property OffSet As Int32
  Public Property Rows As Int32
  Public Property TStamp As String = ""
  Public Property CarregarEventos As Boolean = False
  Public Property CarregarPremios As Boolean = False
End Class
Public Class ModalidadeEvento
  Public Property MI As Int32
  Public Property No As String = ""
  ''' <summary>
  ''' These public fields are created with New, so CobPM, CobAV and their lists exist on a fresh
  ''' instance; Newtonsoft.Json serializes public fields as well as properties.
  ''' </summary>
  Public CobPM As New CoberturaEvento
  Public CobAV As New CoberturaEvento
End Class
Public Class CoberturaEvento
  Public Cats As New List(Of CategoriaEvento)
  Public Torns As New List(Of TorneioEvento)
End Class
Public Class CategoriaEvento
  Public Property CI As Int32
  Public Property No As String
End Class
Public Class TorneioEvento
  Public Property TI As Int32
  Public Property CI As Int32
  Public Property No As String
  Public Property ImHe As String
  ''' <summary>
  ''' CNo is skipped by JSON and has no initializer, so it stays Nothing after deserialization until
  ''' set locally.
  ''' </summary>
  <JsonIgnore()>
  Public Property CNo As String
End Class
