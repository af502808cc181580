''' <summary>
''' Place configuration with fixed ids for three named places and a Sorteio draw kind. It also holds
''' ordering, corrida settings and a link to an associated place.
''' </summary>
Public Class PracaExtracao
    Public Const PracaExtracaoIdBolaoDralero As Int32 = 21
    Public Const PracaExtracaoIdLotinha As Int32 = 23
    Public Const PracaExtracaoIdSuperMania As Int32 = 47

    Enum ENSorteio
        Normal
        Maluquinha
    End Enum

    Property PracaExtracaoId As Int32
    Property TipoApostaId As Int32 = 0
    Property Nome As String = ""
    Property Ativo As Boolean = True
    Property Alteracao As DateTime
    ''' <summary>
    ''' The only binary field; it starts as Nothing.
    ''' </summary>
    Property TStamp As Byte()
    Property Observacao As String = ""
    Property Ordem As String = ""
    Property QtCorridas As Int32
    Property OffSetDisponibilidade As Int32
    ''' <summary>
    ''' Defaults to True, as Ativo does.
    ''' </summary>
    Property Corrida67Calculado As Boolean = True

    Property Sorteio As ENSorteio

    ''' <summary>
    ''' An Int32 id here, whereas ExtracaoInfo holds ExtracaoAssociadaId as a Long.
    ''' </summary>
    Property PracaExtracaoAssociadaId As Int32
    Property Tag As String = ""
End Class
