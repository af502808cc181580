Option Compare Text

Imports Newtonsoft.Json

''' <summary>
''' Requisicao de GET RIFAS
''' </summary>
Public Class RifasWorkForceReq

#Region "Prop"

    ''' <summary>
    ''' Lists have no initializer, so they stay Nothing when the JSON omits them.
    ''' </summary>
    Public Property Rifas As List(Of Long)
    Public Property PracasRifa As List(Of Int32)
    Public Property OffSet As Int32
    Public Property Rows As Int32
    Public Property TStamp As String = ""
    Public Property CarregarPremios As Boolean = False
#End Region

End Class

''' <summary>
''' Classe para Workforce
''' </summary>
Public Class RifaWorkForce

#Region "Prop"

    Public Property Ri As Long 'Identificador
    Public Property Tit As String = ""
    Public Property Sti As String = "" 'Subtitulo
    Public Property Ic As String = "" 'Icone
    Public Property Pi As Long 'Praça (da Federação no exemplo Bragança)
    Public Property Rei As Long 'EventoId (Comp Futebol Regional)
    Public Property Sor As DateTime 'Data do Sorteio (Data em que será definida o numero premiado do sorteio)
    Public Property Fx As Rifa.ENFaixa 'Faixa/tipo da rifa
    ''' <summary>
    ''' If the JSON omits St, the raffle reads as Fechado.
    ''' </summary>
    Public Property St As Rifa.ENStatus = Rifa.ENStatus.Fechado 'Status da Rifa
    Public Property VlB As Decimal 'Valor do Bilhete
    Public Property Prs As List(Of RifaPremioWorkForce) 'Lista com premios
    Public Property Ord As String = "" 'Para ordenar
    Public Property Tc As Boolean = False 'Informa o cliente titulo tem a contemplar (Pode sair no proximo sorteio)

#End Region

#Region "Prop Calculadas"

    ''' <summary>
    ''' Data do sorteio no horário local. me retornando no horario de onde fez a consulta
    ''' </summary>
    ''' <returns></returns>
    <JsonIgnore>
    Public ReadOnly Property SorL As Date
        Get
            ' Marked JsonIgnore so only the server time in Sor goes over the wire. This value
            ' is worked out again on every read.
            Return Utils.DateServer2Local(Sor)
        End Get
    End Property

#End Region


End Class


''' <summary>
''' Classe com premios
''' </summary>
Public Class RifaPremioWorkForce

#Region "Prop"

    Public Property Pr As String = "" 'Titulo Principal       (Premio de 500 números de sorte)
    Public Property Tp As RifaPremio.ENTipo = RifaPremio.ENTipo.Valor 'Tipo do Premio 
    Public Property Vl As Decimal = 0 'Valor do premio caso o tipo seja um valor
    Public Property Ob As String = "" 'Descrição

#End Region

End Class

Public Class AtualizacaoEventosWorkForce

    Public Property Al As String = "" 'Mensagem de alerta do que aconteceu lá, pra dar um toque pro pessoal dar uma olhada no db
    Public Property Es As List(Of EventoWorkForce) 'Eventos atualizados
    ''' <summary>
    ''' Odds here can belong to any event, so each is matched by its own EI.
    ''' </summary>
    Public Property Os As List(Of EventoOddWorkForce) 'Odds atualizadas

End Class

Public Class EventoBaseWorkForce

    Public Property EI As Long
    Public Property No As String = "" 'Nome
    Public Property Ini As DateTime 'Data Hora inicial
    Public Property MI As Int32 = 0 'Minutos do evento
    Public Property CI As Int32 = 0 ' Segundos do evento
    Public Property TI As Int32 = 0 'tempo total do evento!
    Public Property St As Evento.ENStatus = Evento.ENStatus.Fechado 'Se pode atualizar ou não
    Public Property StAV As Evento.ENStatusAV = Evento.ENStatusAV.NaoAgendado 'Se pode atualizar ou não
    Public Property Tp As Evento.ENTipo = Evento.ENTipo.Partida
    Public Property StP As Evento.ENStatusProvedor = Evento.ENStatusProvedor.Unknown 'Vem do provedor??
    Public Property Sc As String = "" 'Placar
    Public Property Ad As String = "" 'Titulo Adicional para exemplo: aonde esta programado para iniciar (Baleizão) ou final (Naval Esporte final da copa)

#Region "Prop Calculados"

    <JsonIgnore>
    Public ReadOnly Property IniL As Date
        Get
            ' Worked out from Ini on every read and never serialized, like SorL.
            Return Utils.DateServer2Local(Ini)
        End Get
    End Property


#End Region

End Class

''' <summary>
''' Classe com informacoes sobre a direção da odd
''' </summary>
Public Class EventoOddRootWorkForce

#Region "Prop"


    ''' <summary>
    ''' Identificador do mercado
    ''' </summary>
    Public Property MI As Int32
    ''' <summary>
    ''' Indentificador da Oddd
    ''' </summary>
    Public Property Od As String = ""
    ''' <summary>
    ''' Definição da faixa
    ''' </summary>
    Public Property Fa As String = ""
    ''' <summary>
    ''' Cotação atual
    ''' </summary>
    Public Property Co As Decimal
    ''' <summary>
    ''' Status da ODD
    ''' </summary>
    Public Property St As EventoOdd.ENStatus = EventoOdd.ENStatus.Aberta
    ''' <summary>
    ''' Nome
    ''' </summary>
    Public Property Nm As String = "" 'Nome
    ''' <summary>
    ''' Nome do mercado
    ''' </summary>
    ''' <returns></returns>
    Public Property NmM As String = ""
    ''' <summary>
    ''' Nome do GRUPO de mercados
    ''' </summary>
    ''' <returns></returns>
    Public Property NmG As String = ""

    Public Overloads Function GetLabel(Optional separadormercado As String = ": ", Optional separadordefaixa As String = " ") As String
        ' The group name is passed as nmm, the market name as nmf and " " as fx, so fx is
        ' never empty here. The market suffix is dropped only when NmM equals NmG. Example:
        ' NmG "Gols", NmM "Total", Nm "Mais" gives "Gols: Mais Total".
        Return GetLabel(NmG, NmM, Nm, " ", separadormercado, separadordefaixa)
    End Function

    Public Overloads Shared Function GetLabel(nmm As String, nmf As String, nmodd As String, fx As String, Optional separadormercado As String = ": ", Optional separadordefaixa As String = " ") As String
        ' Option Compare Text makes both comparisons case-insensitive, so nmf "TOTAL" equals
        ' nmm "total" and the suffix is dropped. In VB, Nothing compares equal to "" and
        ' concatenates as "", so a Nothing fx also drops the suffix.
        Return nmm & separadormercado & nmodd & Utils.Iif(fx = "" OrElse nmf = nmm, "", separadordefaixa & nmf).ToString()
    End Function

    ''' <summary>
    ''' Di, CoAnt and CoAlt are never serialized, so they keep only what the receiving side sets
    ''' on its own copy.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public Property Di As ENDirecao

    ''' <summary>
    ''' This is a field, not a property, while the other odd members are properties.
    ''' </summary>
    <JsonIgnore>
    Public CoAnt As Decimal

    <JsonIgnore>
    Public CoAlt As DateTime

    ''' <summary>
    ''' If the JSON omits A, the initializer keeps it True, so the odd counts as available for
    ''' betting.
    ''' </summary>
    Public Property A As Boolean = True 'Disponivel para apostar

    ''' <summary>
    ''' If the JSON omits StsM, it stays INACTIVE.
    ''' </summary>
    Public Property StsM As EventoOdd.ENStatusMercado = EventoOdd.ENStatusMercado.INACTIVE
    '''<summary>
    '''Para figurar nome na tela
    '''</summary>
    <JsonIgnore>
    Public ReadOnly Property ChaveInterna As String
        Get
            Return MI.ToString() & "." & Od & "." & Fa
        End Get
    End Property


#End Region


#Region "Public/Private"

#Region "Classes"

#End Region
#End Region

    ''' <summary>
    ''' Indefinido is 0, Aumento 1 and Reducao 2, so a new odd starts as Indefinido.
    ''' </summary>
    Public Enum ENDirecao
        Indefinido
        Aumento = 1
        Reducao
    End Enum

End Class


''' <summary>
''' Odd com EI
''' </summary>
Public Class EventoOddWorkForce
    Inherits EventoOddRootWorkForce

#Region "Prop"

    ''' <summary>
    ''' The update list Os is flat across events, so EI is what ties each odd to its event.
    ''' </summary>
    Public Property EI As Long


#End Region

End Class

''' <summary>
''' Proprie classe de eventos dos provedores(terceiros)
''' </summary>
Public Class EventoProvedor
    ''' <summary>
    ''' Identificador alternativo do evento alternativo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property IdProvedor2 As String

End Class


#Region "Full"

Public Class EventoFullWorforce
    Inherits EventoBaseWorkForce

#Region "Prop"


    Public Property Cob As Mercado.ENCobertura = Mercado.ENCobertura.PM 'Mercado
    Public Property Obs As String = ""
    Public Property Ms As List(Of EventoFullMercadoWorkforce) 'Mercados
    ''' <summary>
    ''' Sent back in EventoFullWorkForceReq.Hash.
    ''' </summary>
    Public Property Hash As String = "" 'Para controlar

#End Region


End Class

Public Class EventoFullMercadoWorkforce

    Public Property Tit As String = "" 'Titulo do mercado
    Public Property Cs As List(Of EventoFullOddWorforce) 'Odds
    Public Property Fs As List(Of EventoFullFaixaWorforce) 'Faixas

End Class

Public Class EventoFullFaixaWorforce

    Public Property Tit As String = "" 'Titulo da Faxia
    Public Property Cs As List(Of EventoFullOddWorforce)

End Class

Public Class EventoFullOddWorforce
    Inherits EventoOddRootWorkForce

    Public Property Tit As String = ""

End Class


''' <summary>
''' Classe com informações para o Full
''' </summary>
Public Class EventoFullWorkForceReq

#Region "Prop"

    ''' <summary>
    ''' Cobertura do mercado
    ''' </summary>
    Public Property Cobertura As Mercado.ENCobertura = Mercado.ENCobertura.PM
    Public Property EventoId As Long 'EventoID
    Public Property Hash As String = "" 'Para controlar
    ''' <summary>Flag para informar no GET full que quer as apenas as VALIDAS</summary>
    Public Property ApenasValidas As Boolean = True

#End Region

#Region "Public"


#End Region


End Class


#End Region


Public Class EventosWorkForce

    Public Property Eventos As List(Of EventoWorkForce)
    ''' <summary>
    ''' Kept apart from the OffSet that was sent, so the next page is asked for with this value.
    ''' </summary>
    Public Property NextOffSet As Int32 'proximo offset
    Public Property TStamp As String = ""

End Class
