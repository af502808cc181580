' General results response stamped with a TimeStamp and holding one list per result family, keyed
' by a two-letter suffix.
Imports System.Collections.Generic

Public Class ResultadoGeralResp
    Public Property TimeStamp As DateTime
    ''' <summary>
    ''' Most lists hold ExtracaoResultadoInfo, while ResultadosRF uses RifaResultadoInfo and
    ''' ResultadosBD uses BolaoDezenaResultadoInfo. None of the lists are initialized, so a family
    ''' that is not filled remains Nothing rather than an empty list, and readers must check for it.
    ''' </summary>
    Public Property ResultadosS5 As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosS6 As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosJB As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosRF As List(Of RifaResultadoInfo)
    Public Property ResultadosBD As List(Of BolaoDezenaResultadoInfo)
    Public Property ResultadosKE As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosQS As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosSS As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosTC As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosBN As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosLT As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosSR As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosLD As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosBI As List(Of ExtracaoResultadoInfo)
    Public Property ResultadosSM As List(Of ExtracaoResultadoInfo)

End Class
