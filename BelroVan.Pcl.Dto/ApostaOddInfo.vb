Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

''' <summary>
''' Holds one selection's event, market, odd, range and price, together with flat copies of event,
''' odd, market, sport and tournament details, and its only logic is the computed key built from the
''' first four identifiers.
''' </summary>
Public Class ApostaOddInfo

	Public Property Sequencia As Integer
	Public Property EventoId As Long
	Public Property MercadoId As Int32
	''' <summary>
	''' Odd and Faixa start as empty strings, so a new instance with Faixa unset gives a key ending
	''' in a trailing dot.
	''' </summary>
	Public Property Odd As String = ""
	Public Property Faixa As String = ""
	Public Property Cotacao As Decimal

	Public Property Resultado As EventoOdd.ENResultado
	Public Property Cobertura As Mercado.ENCobertura

	''' <summary>
	''' These fields are plain copied values, and the class keeps no reference to the event or odd
	''' objects they describe.
	''' </summary>
	Public Property EventoOddStatus As EventoOdd.ENStatus
	Public Property EventoOddResultado As EventoOdd.ENResultado
	Public Property EventoInicioEvento As Date
	Public Property EventoNome As String
	Public Property EventoResultado As String
	Public Property EventoStatus As Evento.ENStatus
	Public Property EventoOddNome As String = ""
	Public Property EventoOddNomeMercado As String = ""
	Public Property MercadoNome As String = ""
	Public Property MercadoOrdem As String = ""
	Public Property ModalidadeId As Integer
	Public Property ModalidadeNome As String = ""
	Public Property TorneioId As Integer
	Public Property TorneioNome As String = ""

	''' <summary>
	''' Computed key, kept out of JSON. It joins event, market, odd and range with dots. Example:
	''' EventoId 1234, MercadoId 5, Odd "1", Faixa "" gives "1234.5.1.".
	''' </summary>
	<JsonIgnore()>
	Public ReadOnly Property Chave As String
		Get
			Return EventoId.ToString() & "." & MercadoId.ToString() & "." & Odd & "." & Faixa
		End Get
	End Property

End Class
