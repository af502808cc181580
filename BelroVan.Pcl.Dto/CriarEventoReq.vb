''' <summary>
''' Creation request with ModalidadeId, texts and start and end times. CategoriaId and TorneioId
''' default to zero, Participantes (Int32 ids) starts as Nothing, and VendaPrevia defaults to False.
''' </summary>
Public Class CriarEventoReq

    Public Property ModalidadeId As Int32
    Public Property Nome As String = ""
    Public Property Observacao As String = ""
    Public Property InicioEvento As DateTime
    Public Property FinalEvento As DateTime
    Public Property CategoriaId As Int32 = 0
    Public Property TorneioId As Int32 = 0
    Public Property Participantes As List(Of Int32)
    Public Property EventoIdProvedor As String = ""
    Public Property VendaPrevia As Boolean = False

End Class
