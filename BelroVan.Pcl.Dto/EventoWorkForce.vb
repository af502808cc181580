' Event data object that extends EventoBaseWorkForce with the lists OsPM and OsAV, which
' Newtonsoft.Json serializes, plus display fields that stay out of JSON.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class EventoWorkForce
	Inherits EventoBaseWorkForce

	Public Property OsPM As List(Of EventoOddRootWorkForce)
	Public Property OsAV As List(Of EventoOddRootWorkForce)

	''' <summary>
	''' JsonIgnore keeps these out of JSON both ways, so after deserializing they hold the defaults
	''' set here, with MenuPendente True.
	''' </summary>
	<JsonIgnore>
	Public Property TorneioNome As String = ""
	<JsonIgnore>
	Public Property CategoriaNome As String = ""
	<JsonIgnore>
	Public Property TorneioImgHeaderEvento As String = ""
	<JsonIgnore>
	Public Property Ordem As String = ""
	<JsonIgnore>
	Public Property MenuPendente As Boolean = True
End Class
