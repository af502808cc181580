Public Class AlterarEventoReq

    Public Property EventoId As Int64
    'ModalidadeId não pode ser alterada - chave primária + TimeStamp para controlar concorrência (Não nulo)
    Public Property Nome As String = ""
    ''' <summary>
    ''' TStamp has no initializer and is Nothing until set, though the comment above requires it
    ''' non-null.
    ''' </summary>
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property InicioEvento As DateTime
    Public Property FinalEvento As DateTime
    Public Property CategoriaId As Int32 = 0
    Public Property TorneioId As Int32 = 0
    'Não é possível editar os participantes


End Class
