' Carries the data returned after authentication: token and message, realtime keys, server URLs,
' user, agent and agency ids, minimum and maximum values for PM and AV, and reference lists. Most
' reference lists are paired with a hash string. Most text fields start as empty strings and
' several numeric fields start at zero, while the lists and EventosEmDestaque start as Nothing.
Imports System.Collections.Generic

Public Class AuthRespWebPublicApp2
    Property AuthToken As String = ""
    Property Mensagem As String = ""
    ''' <summary>
    ''' Unlike most other string fields, the two realtime keys have no initializer and stay Nothing
    ''' when unset.
    ''' </summary>
    Property RealtimePublishKey As String
    Property RealtimeSubscribeKey As String
    Property UtcOffSetS As Integer = 0
    Property AppServerUrl As String = ""
    Property UsuarioId As Integer
    Property ApiResourceUrl As String = ""
    Property AgenteId As Integer
    Property AgenciaId As Integer
    Property MinimaCotacaoPM As Decimal = 0
    Property MaximaCotacaoPM As Decimal = 0
    Property MinimaCotacaoAV As Decimal = 0
    Property MaximaCotacaoAV As Decimal = 0
    Property TempoAtrasoEnvioAV As Integer = 0
    Property QtMinimaOddPM As Integer
    Property QtMaximaOddPM As Integer
    Property VlMinimoApostaPM As Decimal
    Property VlMaximoApostaPM As Decimal
    Property VlMaximoPremioPM As Decimal
    Property PermitidoAV As Boolean = False
    Property VlMinimoApostaAV As Decimal
    Property VlMaximoApostaAV As Decimal
    Property VlMaximoPremioAV As Decimal
    Property VlApostaAConfirmar As Decimal = 0
    Property ModalidadeRoteiros As List(Of ModalidadeRoteiroWorkForce)
    ''' <summary>
    ''' The class itself never computes or compares these hash strings. Each one defaults to empty.
    ''' </summary>
    Property HashModalidadeRoteiros As String = ""
    Property Modalidades As List(Of ModalidadeWorkForce2)
    Property HashModalidades As String = ""
    Property PeriodoDiasConsultas As Integer
    Property AcaoId As Integer
    Property EventosEmDestaque As EventosWorkForce
    Property HashEventosEmDestaque As String = ""
    Property GruposOdd As List(Of GrupoOdd)
    Property HashGruposOdd As String = ""
    ''' <summary>
    ''' ModalidadesEvento has no companion hash property, unlike the other reference lists.
    ''' </summary>
    Property ModalidadesEvento As List(Of ModalidadeEvento)
End Class
