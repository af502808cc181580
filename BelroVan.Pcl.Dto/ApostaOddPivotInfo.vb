' Holds one bet's fields together with the fields of one of its event odds in a single flat
' object. Stored properties carry values as set by the caller. The read-only properties at the end
' are computed from those stored values on each read. Because they are marked JsonIgnore, Json.NET
' does not serialize them, so after deserialization they are rebuilt from the stored fields.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json


Public Class ApostaOddPivotInfo


	Public Property ApostaId As Long
	' =========================================================
	'  Campos da aposta
	' =========================================================
	Public Property SequenciaId As Long
	Public Property Localizador As Long
	Public Property Referencia As String
	Public Property ClienteId As Integer
	Public Property AgenciaId As Integer
	Public Property Emissao As Date
	Public Property Status As Aposta.ENStatus
	Public Property QtJogo As Integer

	Public Property TxPremioOriginal As Decimal
	Public Property TxPremioCotado As Decimal
	Public Property TxPremioAjustado As Decimal
	Public Property VlPremioCotado As Decimal
	Public Property VlPremioMaximo As Decimal
	Public Property VlApostaBruta As Decimal
	Public Property VlComissaoColocacao As Decimal
	Public Property VlApostaLiquida As Decimal
	Public Property VlPerda As Decimal
	Public Property VlPremio As Decimal
	Public Property VlDevolucao As Decimal
	Public Property VlRecebido As Decimal
	Public Property VlPago As Decimal
	Public Property VlSaldo As Decimal
	Public Property VlComissaoVenda As Decimal

	Public Property Observacao As String
	Public Property AgenteNome As String
	Public Property AgenciaNome As String
	Public Property RoteiroId As Integer
	Public Property RoteiroNome As String

	' =========================================================
	'  Campos do Evento
	' =========================================================
	Public Property OddSequencia As Integer
	Public Property EventoId As Long
	Public Property Cotacao As Decimal
	Public Property EventoNome As String
	Public Property ModalidadeOrdem As String

	Public Property ModalidadeId As Integer
	Public Property InicioEvento As Date
	Public Property EventoStatus As Evento.ENStatus
	Public Property EventoStatusResultado As Evento.ENStatusResultado
	Public Property ApostaOddResultado As EventoOdd.ENResultado

	Public Property VlPrescrito As Decimal
	Public Property MercadoId As Int32
	Public Property Odd As String
	Public Property Faixa As String
	Public Property LocalidadeId As Integer
	Public Property LocalidadeNome As String
	Public Property RegionalId As Integer
	Public Property RegionalNome As String
	Public Property VlPendente As Decimal
	Public Property StatusValido As Boolean

	Public Property CategoriaNome As String
	Public Property TorneioNome As String
	Public Property MercadoOrdem As String
	Public Property MercadoSimbolo As String
	Public Property Cobertura As Mercado.ENCobertura
	''' <summary>
	''' Starts as an empty string, so it is not Nothing unless a caller assigns Nothing; the same
	''' holds for EventoOddNomeMercado.
	''' </summary>
	Public Property EventoOddNome As String = ""
	Public Property EventoOddNomeMercado As String = ""

	<JsonIgnore()>
	Public ReadOnly Property VlComissaoTotal As Decimal
		Get
			' Total commission is placement plus sale commission, e.g. 2.50 + 1.00 gives 3.50.
			Return VlComissaoColocacao + VlComissaoVenda
		End Get
	End Property

	<JsonIgnore()>
	Public ReadOnly Property VlPremioEDevolucao As Decimal
		Get
			' Adds the prize to the refund, e.g. VlPremio 100 and VlDevolucao 20 give 120.
			Return VlPremio + VlDevolucao
		End Get
	End Property

	<JsonIgnore()>
	Public ReadOnly Property Chave As String
		Get
			' Joins event, market, odd and band with dots, e.g. EventoId 15, MercadoId 3, Odd "1",
			' Faixa "A" gives "15.3.1.A"; a Nothing Odd or Faixa becomes an empty segment, as in
			' "15.3..A".
			Return EventoId.ToString() & "." & MercadoId.ToString() & "." & Odd & "." & Faixa
		End Get
	End Property

	<JsonIgnore()>
	Public ReadOnly Property CoberturaNome() As String
		Get
			' Enum ToString returns the member name, or the number as text when the value matches
			' no defined member.
			Return Cobertura.ToString()
		End Get
	End Property

End Class
