' Holds one event's data: its start and end times, its status and result fields with their change
' dates and histories, the tournament, category and modality names and orders, and its odds.
' Newtonsoft.Json serializes it but skips the two local-time properties, so only the stored
' InicioEvento and FinalEvento are sent.
Imports Newtonsoft.Json

Public Class EventoInfo

    Public Property EventoId As Long
    Public Property ModalidadeId As Integer
    Public Property Nome As String = ""
    Public Property Alteracao As DateTime
    Public Property Observacao As String = ""
    Public Property Status As Evento.ENStatus = Evento.ENStatus.Aberto
    Public Property DataStatus As DateTime
    Public Property HistoricoStatus As String = ""
    Public Property Disponibilidade As Evento.ENDisponibilidade
    Public Property StatusAV As Evento.ENStatusAV = Evento.ENStatusAV.NaoAgendado
    Public Property DataStatusAV As DateTime
    Public Property HistoricoStatusAV As String = ""
    Public Property DisponibilidadeAV As Evento.ENDisponibilidade
    Public Property InicioEvento As DateTime
    Public Property FinalEvento As DateTime
    Public Property CategoriaId As Integer = 0
    Public Property TorneioId As Integer = 0
    Public Property EventoIdProvedor As String = ""
    ''' <summary>
    ''' These name and order fields have no initializer, so they start as Nothing, unlike the string
    ''' fields above that start empty.
    ''' </summary>
    Public Property TorneioNome As String
    Public Property TorneioOrdem As String
    Public Property CategoriaNome As String
    Public Property CategoriaOrdem As String
    Public Property ModalidadeNome As String
    Public Property ModalidadeOrdem As String
    Public Property Resultado As String = ""
    Public Property StatusResultado As Evento.ENStatusResultado = Evento.ENStatusResultado.AConfirmar
    Public Property DataResultado As DateTime
    Public Property ObservacaoResultado As String = ""
    Public Property VendaPrevia As Boolean = False
    ''' <summary>
    ''' Starts as Nothing; no list is created here.
    ''' </summary>
    Public Property Odds As List(Of EventoOddInfo)

    ''' <summary>
    ''' Converted through Utils.DateServer2Local on every read and never stored; JsonIgnore keeps it
    ''' out of the JSON output.
    ''' </summary>
    <JsonIgnore()> _
    Public Overloads ReadOnly Property InicioEventoL() As DateTime
        Get
            Return Utils.DateServer2Local(Me.InicioEvento)
        End Get
    End Property

    ''' <summary>
    ''' Same conversion, applied to FinalEvento.
    ''' </summary>
    <JsonIgnore()> _
    Public Overloads ReadOnly Property FinalEventoL() As DateTime
        Get
            Return Utils.DateServer2Local(Me.FinalEvento)
        End Get
    End Property


    Public Property Tipo As Evento.ENTipo = Evento.ENTipo.Partida

End Class
