' Holds one event's home and away scores and derives the winner from them. The winner is computed
' each time it is read and is never stored.
Imports System
Imports Newtonsoft.Json

Public Class EmitirBolaoEvento

    Public Property EventoId As Long

    Public Property PlacarCasa As Integer

    Public Property PlacarFora As Integer

    ''' <summary>
    ''' Excluded from JSON, so only the two scores are sent. For example, 2 and 1 give Casa, and 1
    ''' and 1 give Empate.
    ''' </summary>
    <JsonIgnore> _
    Public ReadOnly Property Vencedor As ENVencedor
        Get
            If PlacarCasa = PlacarFora Then
                Return ENVencedor.Empate
            ElseIf PlacarCasa > PlacarFora Then
                Return ENVencedor.Casa
            Else
                Return ENVencedor.Fora
            End If
        End Get
    End Property

    Enum ENVencedor
        Casa
        Empate
        Fora
    End Enum

End Class
