' Plain data objects for an event, its status, result and score, with no behaviour beyond
' constructors. Evento gathers every field and nests the enums, whose members carry
' DataAnnotations Display attributes giving a label and sometimes a short label. EventoResultado
' repeats Evento's result fields on their own, and both point to an EventoScore.
' MudancaStatusEvento pairs an event id with a new ENStatus value.
Imports System.ComponentModel.DataAnnotations

Public Class Evento
   ''' <summary>
   ''' Every string starts empty rather than Nothing, and enums get explicit starting values.
   ''' Participantes, Odds, Score and TStamp stay Nothing, dates stay Date.MinValue, and both
   ''' availability fields stay at value 0, Indisponivel.
   ''' </summary>
   Public Sub New()
      Nome = ""
      Observacao = ""
      Status = ENStatus.Aberto
      HistoricoStatus = ""
      StatusAV = Evento.ENStatusAV.NaoAgendado
      HistoricoStatusAV = ""
      AndamentoAV = ""
      ScoreAV = ""
      CategoriaId = 0
      TorneioId = 0
      EventoIdProvedor = ""
      Resultado = ""
      StatusResultado = ENStatusResultado.AConfirmar
      ObservacaoResultado = ""
      VendaPrevia = False
      ' Without this line the default would be Not_Started, because that member, not Unknown,
      ' holds the value 0.
      StatusProvedor = ENStatusProvedor.Unknown
      Tipo = ENTipo.Partida
   End Sub

   Public Property EventoId As Long
   Public Property ModalidadeId As Integer

   Public Property Nome As String
   Public Property TStamp As Byte()
   Public Property Alteracao As Date
   Public Property Observacao As String
   Public Property Status As ENStatus
   Public Property DataStatus As Date
   Public Property HistoricoStatus As String
   Public Property Disponibilidade As ENDisponibilidade

   Public Property StatusAV As ENStatusAV
   Public Property HistoricoStatusAV As String
   Public Property AndamentoAV As String
   Public Property ScoreAV As String
   Public Property DisponibilidadeAV As ENDisponibilidade

   Public Property InicioEvento As Date
   Public Property FinalEvento As Date
   Public Property CategoriaId As Integer
   Public Property TorneioId As Integer
   Public Property Participantes As List(Of Integer)

   Public Property EventoIdProvedor As String
   Public Property Resultado As String
   Public Property StatusResultado As ENStatusResultado
   Public Property DataResultado As Date
   Public Property ObservacaoResultado As String
   Public Property Score As EventoScore

   Public Property VendaPrevia As Boolean
   Public Property Odds As List(Of EventoOdd)
   Public Property StatusProvedor As ENStatusProvedor
   Public Property Tipo As ENTipo

   ''' <summary>
   ''' No explicit values, so members number from 0 in declaration order; reordering or inserting
   ''' members changes the numbers already stored.
   ''' </summary>
   Public Enum ENTipo
      <Display(Name:="Partida")> Partida
      <Display(Name:="Etapa")> Etapa
      <Display(Name:="Temporada")> Temporada
      <Display(Name:="Torneio Simples")> TorneioSimples
      <Display(Name:="Desconhecido")> Desconhecido
   End Enum

   ''' <summary>
   ''' Explicit values 0 to 11 keep each number tied to its member even if declarations are
   ''' reordered.
   ''' </summary>
   Public Enum ENStatusProvedor
      <Display(Name:="Not Started")> Not_Started = 0
      <Display(Name:="Live")> Live = 1
      <Display(Name:="Suspended")> Suspended = 2
      <Display(Name:="Ended")> Ended = 3
      <Display(Name:="Closed")> Closed = 4
      <Display(Name:="Cancelled")> Cancelled = 5
      <Display(Name:="Abandoned")> Abandoned = 6
      <Display(Name:="Delayed")> Delayed = 7
      <Display(Name:="Unknown")> Unknown = 8
      <Display(Name:="Postponed")> Postponed = 9
      <Display(Name:="Interrupted")> Interrupted = 10
      <Display(Name:="Match about to start")> MatchAboutToStart = 11
   End Enum

   Public Enum ENStatus
      ''' <summary>
      ''' ShortName gives an abbreviated label next to the full Name for compact display.
      ''' </summary>
      <Display(Name:="Aberto", ShortName:="Ab")> Aberto
      <Display(Name:="Fechado", ShortName:="Fcr")> Fechado
      <Display(Name:="Cancelado", ShortName:="Xc")> Cancelado
      <Display(Name:="Finalizado", ShortName:="Fin")> Finalizado
   End Enum

   Public Enum ENStatusAV
      <Display(Name:="Não agendado")> NaoAgendado
      <Display(Name:="Agendado")> Agendado
      <Display(Name:="Cancelado")> Cancelado
   End Enum

   Public Enum ENDisponibilidade
      <Display(Name:="Indisponível")> Indisponivel
      <Display(Name:="Disponível")> Disponivel
   End Enum

   Public Enum ENBetStatusAV
      <Display(Name:="Undefined")> Undefined
      <Display(Name:="Started")> Started
      <Display(Name:="Stoped")> Stoped
   End Enum


   Public Enum ENStatusResultado
      ''' <summary>
      ''' AConfirmar is value 0, so an unset StatusResultado already reads as this member even
      ''' without constructor assignment.
      ''' </summary>
      <Display(Name:="Em aberto", ShortName:="Ab")> AConfirmar
      <Display(Name:="Confirmado", ShortName:="Fin")> Confirmado
   End Enum

End Class

Public Class EventoResultado
   ''' <summary>
   ''' Uses the same defaults as Evento's constructor for these three fields; Score and
   ''' DataResultado stay unset.
   ''' </summary>
   Public Sub New()
      Resultado = ""
      StatusResultado = Evento.ENStatusResultado.AConfirmar
      ObservacaoResultado = ""
   End Sub

   Public Property Resultado As String
   Public Property StatusResultado As Evento.ENStatusResultado
   Public Property DataResultado As Date
   Public Property ObservacaoResultado As String
   Public Property Score As EventoScore
End Class

Public Class EventoScore
   ''' <summary>
   ''' Not initialized here, so Infos is Nothing until a caller assigns a list.
   ''' </summary>
   Public Property Infos As List(Of InfoValor)
End Class

''' <summary>
''' No constructor: Historico starts as Nothing and NovoStatus as Aberto, value 0.
''' </summary>
Public Class MudancaStatusEvento
   Public Property EventoId As Long
   Public Property NovoStatus As Evento.ENStatus
   Public Property UsuarioId As Integer
   Public Property Historico As String
End Class
