''' <summary>
''' Holds one treasury account record: its ENTipo, group and OperadoraId, with a TStamp byte array
''' and Alteracao date beside Ativo; Tipo starts as Caixa and Favorita as False.
''' </summary>
Public Class ContaTesouraria
    Public Enum ENTipo
        Caixa = 0
        Supervisor = 1
        Agente = 2
        Cliente = 3
        VinculadaAgente = 4
        BaixaBorderox = 5
        Representante = 6
        VinculadaRepresentante = 7
        VinculadaSupervisor = 8
    End Enum

    Public Property ContaTesourariaId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property Ativo As Boolean
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property GrupoContaTesourariaId As Integer
    Public Property Tipo As ENTipo = ENTipo.Caixa
    Public Property OperadoraId As Integer
    Public Property Favorita As Boolean = False

    ''' <summary>
    ''' Returns True only for ENTipo.Caixa, the same value Tipo defaults to. Every other member, and
    ''' any undefined integer cast to ENTipo, gives False.
    ''' </summary>
    Public Shared Function ISOperadoraLivre(t As ENTipo) As Boolean
        Return t = ContaTesouraria.ENTipo.Caixa
    End Function
End Class
