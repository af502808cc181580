''' <summary>
''' Groups Integer, Decimal and String settings, each with a built-in default, so any property left
''' unassigned keeps the value written here. The list properties have no initializer.
''' </summary>
Public Class ConfigsWorkForceComumIII

    Public Property ValidadeCacheModalidades As Integer = 10
    Public Property ValidadeCacheEventoOddDetalhePM As Integer = 15
    Public Property ValidadeCacheEventoOddDetalheAV As Integer = 10
    Public Property RefreshGrupoEventos As Integer = 60
    Public Property ValidadeCacheRifa As Integer = 15
    Public Property ValidadeCacheBolaoDezena As Integer = 60
    Public Property ValidadeCacheRifaNumero As Integer = 5
    Public Property RowsGrupoEventoDestaque As Integer = 100
    Public Property RowsGrupoEventoOutros As Integer = 100
    Public Property ValidadeCacheBolao As Integer = 30
    Public Property ValidadeAlivePM As Integer = 600
    Public Property ValidadeAliveAV As Integer = 600
    Public Property FrequenciaPing As Integer = 30
    Public Property FrequenciaDownloadExtracoesFromApi As Integer = 60
    Public Property FrequenciaDownloadEventosFromApi As Integer = 60
    ''' <summary>
    ''' All four quotation bounds default to zero, as does TempoAtrasoEnvioAV just below, so a zero
    ''' here means the value was never supplied.
    ''' </summary>
    Public Property MinimaCotacaoPM As Decimal = 0
    Public Property MaximaCotacaoPM As Decimal = 0
    Public Property MinimaCotacaoAV As Decimal = 0
    Public Property MaximaCotacaoAV As Decimal = 0
    Public Property TempoAtrasoEnvioAV As Integer = 0
    Public Property ReimpresaoLimiteMinutos As Integer = 15
    ''' <summary>
    ''' Widgets, ClubesTipoCerto and MainMenu have no initializer and stay Nothing until assigned,
    ''' so code reading them must check for Nothing before iterating.
    ''' </summary>
    Public Property Widgets As List(Of BRWidget)
    Public Property ClubesTipoCerto As List(Of ClubeTimeCerto)
    Public Property MensagemCoberturaAoVivo As String = "Evento Com Cobertura AO VIVO - APOSTE também durante a partida !!!"
    Public Property MainMenu As List(Of String)


End Class
