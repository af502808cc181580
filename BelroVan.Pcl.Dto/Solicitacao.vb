Public Class Solicitacao

    ''' <summary>
    ''' Implicitly numbered 0 to 3 in this order. Inserting a member shifts the values that are
    ''' already stored or serialized.
    ''' </summary>
    Public Enum  ENAndamento
        ''' <summary>
        ''' Ainda não concluiu a autorização requerida que pode ser de 1 ou 2 níveis.
        ''' </summary>
        Autorizando

        ''' <summary>
        ''' Já autorizado, mas ainda não executado totalmente (Pode ser 1 ou 2 níveis) ;
        ''' </summary>
        Executando

        ''' <summary>
        ''' Já executado, mas ainda falta aprovar.
        ''' </summary>
        Aprovando

        ''' <summary>
        ''' Concluída por autorizadores, executores e aprovadores.
        ''' </summary>
        Concluida
    End Enum


    ''' <summary>
    ''' Values are explicit, so members can be reordered safely. A new member needs a number
    ''' that is not already used.
    ''' </summary>
    Public Enum ENStatus

        PendenteAutorizacao1 = 0
        PendenteAutorizacao2 = 1
        Negada = 2
        Cancelada = 3
        PendenteExecucao1 = 4
        EmExecucao1 = 5
        PendenteExecucao2 = 6
        EmExecucao2 = 7
        PendenteAprovação = 8
        Aprovada = 9
        NaoAprovada = 10

    End Enum


End Class
