''' <summary>
''' Informações Expandidas de LancamentoTesouraria de Saldo
''' </summary>
Public Class LancamentoTesourariaInfo
    ''' Código
    Public Property LancamentoTesourariaId As Long
    ''' Código do registro de origem
    Public Property LancamentoTesourariaIdOrigem As Long
    ''' Origem do cadastro
    Public Property Origem As String
    ''' Status do lançamento
    Public Property Status As LancamentoTesouraria.ENStatus = LancamentoTesouraria.ENStatus.Valido
    ''' Data do lançamento
    Public Property Data As Date
    ''' Código do evento ao qual pertence
    Public Property EventoTesourariaId As Long
    ''' Conta tesourarua
    Public Property ContaTesourariaId As Integer
    ''' Conta tesourarua de destino
    Public Property ContaTesourariaDestinoId As Integer
    ''' Finalizadora
    Public Property FinalizadoraId As Integer
    ''' Valor do Lançamento
    Public Property Valor As Decimal
    ''' Histórico do lançamento. Só tem mais de um histórico se tiver mais de 1 um lançamento
    Public Property Historico As String = ""
    ''' Referencia (código da origem)
    Public Property Referencia As String
    ''' Tag
    Public Property Tag As String
    ''' evento
    Public Property EventoTesourariaNome As String
    ''' evento
    Public Property EventoTesourariaOrdem As String
    ''' conta de origem
    Public Property ContaTesourariaNome As String
    ''' <summary>
    ''' Display order of the origin account, shown beside ContaTesourariaNome. This reporting field
    ''' does not exist on LancamentoTesouraria. It is text, like EventoTesourariaOrdem, so sorting
    ''' on it compares characters rather than numbers: "10" comes before "9" unless the values are
    ''' padded to the same width. It has no initializer and stays Nothing until it is set.
    ''' </summary>
    Public Property ContaTesourariaOrdem As String
    ''' conta de destino
    Public Property ContaTesourariaDestinoNome As String
    ''' aposta
    Public Property ApostaId As Long
    ''' voucher
    Public Property VoucherId As Long
    ''' Código do grupo da conta de tesouraria de origem
    Public Property GrupoContaTesourariaId As Integer
    ''' nome do grupo da conta de tesouraria de origem
    Public Property GrupoContaTesourariaNome As String
    ''' código da prestação de contas
    Public Property PrestacaoContasId As Long
    ''' Tipo da conta Origem
    Public Property ContaTesourariaTipo As ContaTesouraria.ENTipo = ContaTesouraria.ENTipo.Caixa
    ''' código do borderô do supervisor
    Public Property BorderoSupervisorId As Long
    ''' Operadora da conta de origem
    Public Property ContaTesourariaOperadoraId As Integer
    ''' Operadora da conta de destino
    Public Property ContaTesourariaDestinoOperadoraId As String
End Class
