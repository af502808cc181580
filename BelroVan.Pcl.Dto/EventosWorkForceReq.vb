' Request data for events, filtered by lists of event ids, modalidades, categorias and torneios,
' with GrupoOdd, FiltroAdicional, OffSet, Rows and TStamp.
Imports BelroVan.Pcl.Dto.Mercado

Public Class EventosWorkForceReq
	''' <summary>
	''' Defaults to ENCobertura.PM; the lists start as Nothing unless assigned.
	''' </summary>
	Public Property Cobertura As ENCobertura = ENCobertura.PM
	Public Property Eventos As List(Of Long)
	Public Property Modalidades As List(Of Integer)
	Public Property Categorias As List(Of Integer)
	Public Property Torneios As List(Of Integer)
	Public Property GrupoOdd As Integer
	Public Property FiltroAdicional As String = ""
	Public Property OffSet As Integer
	Public Property Rows As Integer
	Public Property TStamp As String = ""
End Class
