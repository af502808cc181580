''' <summary>
''' Response types for bet issuance. The base carries the issued bet's identifiers, slip and
''' destination. EmitirApostaResp adds adjusted odds, a server message, the limit balance, an
''' optional pre-sale and the processing return list, which also satisfies IEmitirApostaResp.
''' </summary>
Public Class PreVendaResp
  Public Property PreVendaId As Int64
  Public Property Emissao As DateTime
  Public Property Validade As DateTime
  Public Property UrlConsulta As String
End Class

Public Class EmitirApostaRespBase
  Public Property ApostaId As Int64
  Public Property Emissao As DateTime
  Public Property Localizador As Int64
  Public Property UrlConsulta As String
  Public Property DetalheCliente As DetalheClienteAtualizado
  Public Property Slip As Slip

  'Terceiros
  Public Property ApostaIdTerceiros As String = ""
  Public Property DestinoSlip As Aposta.ENDestinoSlip
End Class


''' <summary>
''' This is a named List(Of InfoValor) subclass, so it can serve as a distinct interface member
''' type.
''' </summary>
Public Class RetornoProcessamento
  Inherits List(Of InfoValor)
End Class

Public Class EmitirApostaResp
  Inherits EmitirApostaRespBase
  Implements IEmitirApostaResp



  ''' <summary>
  ''' This reuses the request's odd type, so adjusted odds keep the same fields and computed key.
  ''' </summary>
  Public Property OddsAjustadas As List(Of EmitirApostaOdd)

  Public Property MensagemServidor As String


  Public Property SaldoLimite As Decimal

  Public Property PreVenda As PreVendaResp
  Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

End Class
