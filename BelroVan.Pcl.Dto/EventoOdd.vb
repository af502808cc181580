Public Class EventoOdd

    Public Enum ENEstadoOdd
        Invisivel
        VisivelAtiva
        VisivelInativa
    End Enum

    Public Enum ENMetodo
        OnLine
        Manual
    End Enum

    Public Enum ENResultado
        Pendente
        Perdedora
        Vencedora
        Cancelada
    End Enum

    Public Enum ENStatus
        ''' <summary>
        ''' Numbering starts at 1, so an integer 0 matches no member.
        ''' </summary>
        Aberta = 1
        Fechada = 2
    End Enum

    ''' <summary>
    ''' These explicit values are the integers stored and exchanged, so they must stay as they are.
    ''' </summary>
    Public Enum ENStatusMercado

        'DESCRIÇÃO OBTIDA DO PROVEDOR : 2017-07-07
        CANCELLED = -4 ' mercado cancelado - deverá ser devolvido o valor apostado
        SETTLED = -3 'mercado finalizado - não poderão haver mais alterações no resultado
        HANDED_OVER = -2 ' mercado esta sendo finalizado - poderão haver alterações do resultado durante a tarde (pode definir resultado). Após essa etapa não poderá haver mais alterações
        SUSPENDED = -1 ' mercado suspenso
        INACTIVE = 0 ' mercado nao foi ativado
        ''' <summary>
        ''' The brackets only escape the identifier; the member name is still ACTIVE.
        ''' </summary>
        [ACTIVE] = 1 ' mercado ativo

    End Enum

    Property EventoId As Long
    Property MercadoId As Integer

    Property Odd As String = ""
    Property Faixa As String = ""

    Property Cotacao As Decimal

    Property Data As Date

    Property Historico As String = ""

    Property Metodo As ENMetodo = ENMetodo.OnLine

    Property Status As ENStatus = ENStatus.Aberta

    Property Resultado As ENResultado = ENResultado.Pendente

    Property CotacaoProvedor As Decimal

    Property Nome As String = ""
    Property NomeMercado As String = ""

    ''' <summary>
    ''' Defaults to ACTIVE when the data omits the market status.
    ''' </summary>
    Property StatusMercado As ENStatusMercado = ENStatusMercado.ACTIVE

    ''' <summary>
    ''' Built from other fields and left out of JSON, so it is never sent or read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    ReadOnly Property Chave As String
        Get
            ' Example: EventoId 10, MercadoId 3, Odd "1" and Faixa "" give "10.3.1.".
            Return EventoId.ToString & "." & MercadoId.ToString & "." & Odd & "." & Faixa
        End Get
    End Property

    ''' <summary>
    ''' Left out of JSON and worked out again from MercadoId on each read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    ReadOnly Property Cobertura As Mercado.ENCobertura
        Get
            Return Mercado.GetCobertura(MercadoId)
        End Get
    End Property

End Class
