' Plain data carriers with no behaviour: every class holds only auto-properties, and request and
' response shapes come in pairs, such as ApanhaPrestacaoContasReq with ApanhaPrestacaoContasResp
' and RetiradaReq with RetiradaResp. Requests carry agency, user and printer model, and both
' responses return a Slip. The classes share no state and need no call order. Unset values keep
' their type default unless an initializer gives one.
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Its PrestacaoContasId and Sequencia pair matches the fields that ApanhaPrestacaoContasDetalheReq
''' sends.
''' </summary>
Public Class PrestacaoContasDetalheApanhaInfo
    Public Property PrestacaoContasId As Long
    Public Property Emissao As Date
    Public Property AgenciaId As Long
    Public Property Valor As Decimal
    Public Property CentroCustoId As Long
    Public Property SubCentroCustoId As Long
    Public Property Sequencia As Integer
    Public Property LancamentoTesourariaId As Long
    Public Property Historico As String
    Public Property ApostaId As Long
    Public Property Localizador As Long
    Public Property StatusApanha As PrestacaoContas.ENStatusApanha
    Public Property UsuarioIdApanha As Long
    Public Property ObservacaoApanha As String
    Public Property DataApanha As Date
End Class
Public Class ApanhaPrestacaoContasReq
    Public Property AgenciaId As Long
    Public Property UsuarioId As Long
    Public Property ModeloImpressora As Impressora.ENModelo
    ''' <summary>
    ''' Has no initializer, so it is Nothing until a caller or deserializer assigns a list.
    ''' </summary>
    Public Property Detalhes As List(Of ApanhaPrestacaoContasDetalheReq)
End Class
Public Class ApanhaPrestacaoContasDetalheReq
    Public Property PrestacaoContasId As Long
    Public Property Sequencia As Integer
    Public Property Valor As Decimal
End Class
Public Class ApanhaPrestacaoContasResp
    Public Property ObservacaoApanha As String
    Public Property Slip As Slip
End Class
Public Class PrestacaoContasInfo
    Public Property PrestacaoContasId As Long
    Public Property SequenciaId As Long
    Public Property SupervisorId As Integer
    ''' <summary>
    ''' Integer here but Long in the apanha classes, so copying between them needs a narrowing
    ''' conversion that overflows past Integer.MaxValue.
    ''' </summary>
    Public Property AgenciaId As Integer
    Public Property Emissao As Date
    ''' <summary>
    ''' A new instance starts as Executada rather than as the enum's first member.
    ''' </summary>
    Public Property Status As PrestacaoContas.ENStatus = PrestacaoContas.ENStatus.Executada
    Public Property PrestacaoContasIdAnterior As Long
    Public Property InicioMovimento As Date
    Public Property FinalMovimento As Date
    Public Property VlSaldoInicial As Decimal
    Public Property VlDebito As Decimal
    Public Property VlCredito As Decimal
    Public Property VlSaldoFinal As Decimal
    Public Property AgenciaNome As String
    Public Property RoteiroId As Integer
    Public Property RoteiroNome As String
    Public Property AgenciaContaTesourariaId As Integer
    Public Property AgenciaContaTesourariaNome As String
    Public Property SupervisorNome As String
    Public Property SupervisorContaTesourariaId As Integer
    Public Property SupervisorContaTesourariaNome As String
    Public Property VlApostaPC As Decimal
    Public Property VlApostaLT As Decimal
    Public Property VlLancamentoPC As Decimal
    Public Property VlLancamentoLT As Decimal
    Public Property OperadoraId As Integer
End Class
Public Class PrestacaoContasRascunhoReq
    ''' <summary>
    ''' Starts as True, so a request built without setting it carries True.
    ''' </summary>
    Public Property Rascunho As Boolean = True
    Public Property SupervisorId As Integer
    Public Property AgenciaId As Integer
    Public Property UsuarioId As Integer
    Public Property Localizacao As Localizacao
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property Front As String = ""
End Class
Public Class PrestacaoContasResumo
    Public Property EventoTesourariaId As Integer
    Public Property Historico As String = ""
    Public Property QuantidadeDetalhes As Integer
    Public Property QuantidadeExecutada As Integer
    Public Property Valor As Decimal
End Class
Public Class Retirada
    ''' <summary>
    ''' Valido is 0 and Cancelado is 1 by declaration order, so an unset ENStatus value reads as
    ''' Valido.
    ''' </summary>
    Public Enum ENStatus
        Valido
        Cancelado
    End Enum
End Class
Public Class RetiradaReq
    Public Property SupervisorId As Integer
    Public Property AgenciaId As Integer
    Public Property VlRetirada As Decimal
    Public Property UsuarioId As Integer
    Public Property Observacao As String
    Public Property ModeloImpressora As Impressora.ENModelo
End Class
Public Class RetiradaResp
    Public Property RetiradaId As Long
    Public Property Emissao As Date
    Public Property Slip As Slip
End Class
