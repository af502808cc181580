' Mirrors Rifa's fields without TStamp and adds PracaRifaNome and PracaRifaOrdem, with prizes held
' as RifaPremioInfo items; it reuses Rifa's enums and matching defaults.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class RifaInfo

    Public Property RifaId As Int64

    Public Property Titulo As String = ""

    Public Property SubTitulo As String = ""

    Public Property Icone As String = ""

    Public Property PracaRifaId As Int32 = 0

    Public Property RegulamentoId As Int32 = 0

    Public Property DataSorteio As Date

    Public Property Faixa As Rifa.ENFaixa = Rifa.ENFaixa.Milhar

    Public Property Status As Rifa.ENStatus = Rifa.ENStatus.Aberto

    Public Property DataStatus As Date

    Public Property HistoricoStatus As String = ""

    Public Property Disponibilidade As Rifa.ENDisponibilidade

    ''' <summary>
    ''' Recomputed from DataSorteio through Utils.DateServer2Local on every read. JsonIgnore keeps
    ''' it out of Newtonsoft.Json output and input, so only DataSorteio travels.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property DataSorteioL As Date
        Get
            Return Utils.DateServer2Local(DataSorteio)
        End Get
    End Property

    Public Property Alteracao As Date

    Public Property Observacao As String = ""

    Public Property VlBilhete As Decimal = 0

    Public Property VlComissaoVenda As Decimal = 0

    Public Property QtPremio As Int32 = 0

    Public Property Resultado As String = ""

    Public Property StatusResultado As Rifa.ENStatusResultado = Rifa.ENStatusResultado.AConfirmar

    Public Property DataResultado As Date

    Public Property ObservacaoResultado As String = ""

    Public Property Ordem As String = ""

    ''' <summary>
    ''' Unlike the other strings, these have no initializer, so they stay Nothing unless set.
    ''' </summary>
    Public Property PracaRifaNome As String

    Public Property PracaRifaOrdem As String

    Public Property TelaCheia As Boolean = False

    ''' <summary>
    ''' Stays Nothing until a list is assigned.
    ''' </summary>
    Public Property Premios As List(Of RifaPremioInfo)

End Class
