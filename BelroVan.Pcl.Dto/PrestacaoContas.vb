' Models one accounting statement ("prestação de contas") serialized with Newtonsoft.Json. Opening
' balance, debit, credit and closing balance each come as a pair: a recorded value and a "Teorico"
' value. The statement holds lists of summary and detail lines, status, validation and collection
' ("apanha") states, and the location of the statement and of the agent. The two debtor labels are
' computed from the balances and left out of the JSON.
Imports Newtonsoft.Json
Public Class PrestacaoContas
    Enum ENStatus
        Cancelada = 0
        Executada = 1
        Conferida = 2
    End Enum

    Public Property PrestacaoContasId As Long
    Public Property SequenciaId As Long
    Public Property SupervisorId As Integer
    Public Property AgenciaId As Integer
    Public Property Emissao As DateTime
    ''' <summary>
    ''' Defaults to Executada (1), not Cancelada, so a newly built statement is never treated as
    ''' cancelled, even though Cancelada is the enum's zero value.
    ''' </summary>
    Public Property Status As PrestacaoContas.ENStatus = PrestacaoContas.ENStatus.Executada
    Public Property PrestacaoContasIdAnterior As Long
    Public Property InicioMovimento As DateTime
    Public Property FinalMovimento As DateTime
    Public Property VlSaldoInicial As Decimal
    Public Property VlSaldoInicialTeorico As Decimal
    Public Property VlDebito As Decimal
    Public Property VlDebitoTeorico As Decimal
    Public Property VlCredito As Decimal
    Public Property VlCreditoTeorico As Decimal
    Public Property VlSaldoFinal As Decimal
    Public Property VlSaldoFinalTeorico As Decimal

    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime

    Public Property Observacao As String
    Public Property Resumos As List(Of PrestacaoContasResumo)
    Public Property Detalhes As List(Of PrestacaoContasDetalhe)

    Public Property UsuarioId As Integer

    Public Property AppVersaoTablet As String = ""
    Public Property AppVersaoServidor As String = ""
    Public Property Localizacao As Localizacao

    Public Property Endereco As String = ""
    Public Property LocalizacaoAgente As Localizacao
    Public Property EnderecoAgente As String = ""
    Public Property DataLocalizacaoAgente As DateTime
    Public Property Distancia As String = ""

    ''' <summary>
    ''' JsonIgnore keeps this derived label out of the payload. The sign of VlSaldoFinal picks the
    ''' label: 150.00 gives "Agt Deve", -20.00 gives "Oper Deve", and 0 gives an empty string.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property DevedorFinal As String
        Get
            If (VlSaldoFinal = 0) Then
                Return ""
            ElseIf (VlSaldoFinal > 0) Then
                Return "Agt Deve"
            Else
                Return "Oper Deve"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same sign rule as DevedorFinal, applied to VlSaldoInicial, so both labels read a
    ''' positive balance the same way.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property DevedorInicial As String
        Get
            If (VlSaldoInicial = 0) Then
                Return ""
            ElseIf (VlSaldoInicial > 0) Then
                Return "Agt Deve"
            Else
                Return "Oper Deve"
            End If
        End Get
    End Property

    ''' <summary>
    ''' A new statement starts with validation Pendente, and the validating user, note and date are
    ''' left unset.
    ''' </summary>
    Public Property StatusValidacao As PrestacaoContas.ENStatusValidacao = PrestacaoContas.ENStatusValidacao.Pendente
    Public Property UsuarioIdValidacao As Integer
    Public Property ObservacaoValidacao As String = ""
    Public Property DataValidacao As DateTime

    Enum ENStatusApanha
        Pendente = 0
        Dispensada = 1
        Coletada = 2
    End Enum
    ''' <summary>
    ''' The statement defaults to Coletada, while each detail line defaults to Pendente.
    ''' </summary>
    Public Property StatusApanha As PrestacaoContas.ENStatusApanha = PrestacaoContas.ENStatusApanha.Coletada

    Enum ENStatusValidacao
        Pendente = 0
        Dispensada = 1
        Validado = 2
    End Enum

    Public Property SupervisorNome As String
    Public Property Bags As String

    ''' <summary>
    ''' Backed by Long so a value can be compared directly with the Long id fields; Nenhum (0) is
    ''' the only member.
    ''' </summary>
    Enum ENIdentificador As Long
        Nenhum = 0
    End Enum

    Enum ENSituacao
        Criada = 0
        Fechada = 1
        Transmitida = 2
        Finalizada = 3
    End Enum

    Enum ENTipoPrestacao
        Interno = 0
        TeleSena = 1
    End Enum
End Class
