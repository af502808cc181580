' Request types for issuing a bet. EmitirApostaReqBase holds the client, agency, amounts, payment,
' printing and device fields. EmitirApostaOdd describes one selection and derives its lookup key
' and coverage from its own fields. EmitirApostaReq adds the list of selections to the base
' fields.
Imports System.ComponentModel.DataAnnotations

Public Class EmitirApostaReqBase
  Implements IEmitirApostaReq

  Public Property Referencia As String
  Public Property ClienteId As Int32
  Public Property AgenciaId As Int32
  Public Property AgenteId As Int32
  Public Property TipoApostaId As TipoAposta.ENTipo
  Public Property QtJogo As Int32
  Public Property TxPremioCotado As Decimal
  Public Property VlPremioCotado As Decimal
  Public Property VlPremioMaximo As Decimal
  Public Property VlApostaBruta As Decimal
  Public Property VlComissaoColocacao As Decimal
  Public Property VlRepasse As Decimal
  Public Property VlApostaLiquida As Decimal
  ''' <summary>
  ''' This is the only property in the base marked Overridable, so a subclass can replace its
  ''' accessors.
  ''' </summary>
  Public Overridable Property FinalizadoraId As Int32
  Public Property VlRecebido As Decimal
  Public Property UsuarioId As Int32
  Public Property Observacao As String
  Public Property ModeloImpressora As Impressora.ENModelo

  Public Property ModoOperacao As ENModoOperacao
  Public Property Tag As String
  Public Property Localizacao As Localizacao
  ''' <summary>
  ''' These string properties start as empty strings rather than Nothing, so concatenation or
  ''' comparison works even when a caller never sets them.
  ''' </summary>
  Public Property Telefone As String = ""
  Public Property Processamento As String = ""
  Public Property PreVendaId As Int64
  Public Property Origem As Aposta.ENOrigem = Aposta.ENOrigem.Padrao
  Public Property Nsu2 As String = ""
  Public Property DestinoSlip As Aposta.ENDestinoSlip = Aposta.ENDestinoSlip.Impressao
  Public Property VersaoJogo As String = ""
  Public Property UsuarioIdAssociado As Int32
End Class

Public Class EmitirApostaOdd

  Public Property EventoId As Int64
  Public Property MercadoId As Int32
  Public Property Odd As String = ""
  Public Property Faixa As String = ""


  Public Property Cotacao As Decimal
  Public Property Rejeicao As String = ""

  ''' <summary>
  ''' JsonIgnore keeps this computed value out of serialized JSON, so the value is rebuilt from the
  ''' other fields on each side.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnore>
  Public ReadOnly Property Chave As String
    Get
      ' Joins the fields with dots; for example, EventoId 10, MercadoId 3, Odd "1" and an empty
      ' Faixa give "10.3.1.".
      Return Me.EventoId.ToString() & "." & Me.MercadoId.ToString() & "." & Me.Odd & "." & Me.Faixa
    End Get
  End Property


  <Newtonsoft.Json.JsonIgnore>
  Public ReadOnly Property Cobertura As Mercado.ENCobertura
    Get
      ' Coverage is not stored; it is looked up from MercadoId on every read.
      Return Mercado.GetCobertura(Me.MercadoId)
    End Get
  End Property
End Class

Public Class EmitirApostaReq
    Inherits EmitirApostaReqBase


  ''' <summary>
  ''' Odds has no initializer, so it is Nothing until it is assigned.
  ''' </summary>
  Public Property Odds As List(Of EmitirApostaOdd)
End Class
