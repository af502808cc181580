''' <summary>
''' Combines Fator, Status, Resultado and two Placar scores with fields prefixed Evento. Status and
''' StatusResultado both use BolaoEvento.ENStatus, while EventoStatusResultado uses
''' Evento.ENStatusResultado and defaults to AConfirmar. EventoNome starts as Nothing, unlike the
''' other strings.
''' </summary>
Public Class BolaoEventoInfo
    Public Property EventoId As Int64
    Public Property Fator As Int32

    Public Property Status As BolaoEvento.ENStatus
    Public Property Resultado As String = ""
    Public Property PlacarCasa As Int32
    Public Property PlacarFora As Int32
    Public Property StatusResultado As BolaoEvento.ENStatus


    'INFO EVENTO
    Public Property EventoNome As String
    Public Property EventoInicioEvento As DateTime
    Public Property EventoFinalEvento As DateTime
    Public Property EventoStatus As Evento.ENStatus = Evento.ENStatus.Aberto
    Public Property EventoResultado As String = ""
    Public Property EventoStatusResultado As Evento.ENStatusResultado = Evento.ENStatusResultado.AConfirmar

End Class
