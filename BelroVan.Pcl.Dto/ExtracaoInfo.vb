' Flat record of an extraction: its type, status history, result data and the linked place and bet
' type, copied by id and name. DataL and ExtracaoLabel are computed from Data on each read and are
' left out of Newtonsoft JSON.
Imports Newtonsoft.Json

Public Class ExtracaoInfo
    Property ExtracaoId As Long
    Property Tipo As Extracao.ENTipo
    Property Nome As String = ""
    Property Alteracao As DateTime
    Property Observacao As String = ""
    ''' <summary>
    ''' Defaults to Aberta, so a new instance starts open until the status is set.
    ''' </summary>
    Property Status As Extracao.ENStatus = Extracao.ENStatus.Aberta
    Property DataStatus As Date
    Property HistoricoStatus As String = ""
    Property Data As Date
    Property LabelHora As String = ""
    Property Disponibilidade As Extracao.ENDisponibilidade

    Property Resultado As String = ""
    Property ResultadoCompleto As String = ""
    ''' <summary>
    ''' Defaults to AConfirmar until a result status is assigned.
    ''' </summary>
    Property StatusResultado As Extracao.ENStatusResultado = Extracao.ENStatusResultado.AConfirmar
    Property DataResultado As Date

    Property PracaExtracaoId As Int32
    Property PracaExtracaoNome As String = ""
    Property TipoApostaId As Int32
    Property TipoApostaNome As String = ""
    Property OffSetDisponibilidade As Int32

    ''' <summary>
    ''' JsonIgnore keeps these derived values out of serialized payloads, so a receiver recomputes
    ''' them from Data.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property DataL As Date
        Get
            ' Runs Utils.DateServer2Local on every read, and nothing is cached.
            Return Utils.DateServer2Local(Data)
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property ExtracaoLabel As String
        Get
            ' Gives a two-digit day, month and year, then 24-hour time, a space and Nome. The /
            ' and : become the current culture's separators.
            Return Data.ToString("dd/MM/yy HH:mm") & " " & Nome
        End Get
    End Property

    Property ExtracaoAssociadaId As Long
    Property PracaExtracaoSorteio As PracaExtracao.ENSorteio

    Property Tag As String = ""
End Class
