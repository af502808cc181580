' Flat data with no logic about one entry in a bolão: the event's own fields, this entry's score
' pair, result and points, and the matching BolaoEvento fields.
Imports System.ComponentModel.DataAnnotations

Public Class ApostaBolaoInfo

    Public Property Sequencia As Int64
    Public Property EventoId As Int64
    Public Property EventoNome As String
    Public Property EventoStatus As Evento.ENStatus
    Public Property EventoInicioEvento As Date
    Public Property EventoResultado As String
    Public Property EventoStatusResultado As Evento.ENStatusResultado
    Public Property PlacarCasa As Int32
    Public Property PlacarFora As Int32
    ''' <summary>
    ''' Resultado has the same type, BolaoEvento.ENStatus, as BolaoEventoStatus, so the two values
    ''' can be compared directly without conversion.
    ''' </summary>
    Public Property Resultado As BolaoEvento.ENStatus
    Public Property Pontos As Int32
    Public Property BolaoEventoFator As Int32
    Public Property BolaoEventoStatus As BolaoEvento.ENStatus
    Public Property BolaoEventoResultado As String
    Public Property BolaoEventoStatusResultado As BolaoEvento.ENStatusResultado
    Public Property BolaoEventoPlacarCasa As Int32
    Public Property BolaoEventoPlacarFora As Int32

End Class
