''' <summary>
''' Holds one Rifa record as settable properties, and its nested enums are reused by RifaInfo and
''' RifaResultado. Strings start as empty text rather than Nothing. Faixa starts at Milhar, Status
''' at Aberto and StatusResultado at AConfirmar. Disponibilidade and the Date properties keep their
''' type defaults, so Disponibilidade starts as Indisponivel, whose value is 0. Enum members carry
''' implicit values counted from 0, so reordering them changes their numbers. Premios stays Nothing
''' until a list is assigned.
''' </summary>
Public Class Rifa

    Enum ENFaixa
        Centena
        Milhar
        DezenaMilhar
        ShowPremios
        RifaMilhao
    End Enum

    Enum ENStatus
        Aberto
        Fechado
        Cancelado
        Finalizado
    End Enum

    Enum ENDisponibilidade
        Indisponivel
        Disponivel
    End Enum

    Enum ENStatusResultado
        AConfirmar
        Confirmado
    End Enum

    Public Property RifaId As Int64

    Public Property Titulo As String = ""

    Public Property SubTitulo As String = ""

    Public Property Icone As String = ""

    Public Property PracaRifaId As Int32 = 0

    Public Property RegulamentoId As Int32 = 0

    Public Property DataSorteio As Date

    Public Property Faixa As ENFaixa = ENFaixa.Milhar

    Public Property Status As ENStatus = ENStatus.Aberto

    Public Property DataStatus As Date

    Public Property HistoricoStatus As String = ""

    Public Property Disponibilidade As ENDisponibilidade

    Public Property TStamp As Byte()

    Public Property Alteracao As Date

    Public Property Observacao As String = ""

    Public Property VlBilhete As Decimal = 0

    Public Property VlComissaoVenda As Decimal = 0

    Public Property QtPremio As Int32 = 0

    Public Property Resultado As String = ""

    Public Property StatusResultado As ENStatusResultado = ENStatusResultado.AConfirmar

    Public Property DataResultado As Date

    Public Property ObservacaoResultado As String = ""

    Public Property Ordem As String = ""

    Public Property Premios As List(Of RifaPremio)

    Public Property TelaCheia As Boolean = False

End Class
