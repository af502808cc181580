''' <summary>
''' lançamento da tesouraria
''' </summary>
Public Class LancamentoTesouraria
    ''' Código
    Public Property LancamentoTesourariaId As Long
    ''' Código do registro de origem
    Public Property LancamentoTesourariaIdOrigem As Long
    ''' Origem do cadastro
    Public Property Origem As String
    ''' Status do lançamento
    Public Property Status As ENStatus = ENStatus.Valido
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
    ''' TimeStamp
    Public Property TStamp As Byte()
    ''' Alteração
    Public Property Alteracao As Date
    ''' Código da prestação de contas
    Public Property PrestacaoContasId As Long
    ''' Código do Borderô do supervisor
    Public Property BorderoSupervisorId As Long

#Region "Enumerations"
    ''' Enum de Status
    Public Enum ENStatus As Integer
        ''' válido
        Valido = 0
        ''' cancelado
        Cancelado = 1
    End Enum
#End Region
End Class
