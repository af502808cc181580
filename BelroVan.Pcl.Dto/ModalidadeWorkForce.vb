''' <summary>
''' Informações da Equipe
''' </summary>
Public Class SupervisorBaseWorkForce

    ''' <summary>
    ''' Id
    ''' </summary>
    Public Property SupervisorId As Integer

    ''' <summary>
    ''' Nome
    ''' </summary>
    Public Property Nome As String


    ''' <summary>
    ''' Indica se é responsável geral pela equipe
    ''' </summary>
    Public Property Geral As Boolean

    ''' <summary>
    ''' Id da Conta Tesourária da equipe
    ''' </summary>
    Public Property ContaTesourariaId As Integer

    ''' <summary>
    ''' Perfil
    ''' </summary>
    Public Property Perfil As Supervisor.ENPerfil = Supervisor.ENPerfil.Leitura

    ''' <summary>
    ''' Login Eletrônico Id
    ''' </summary>
    Public Property LoginId As String

    ''' <summary>
    ''' Relação de Roteiros Padrões associados ao Supervisor
    ''' </summary>
    Public Property Roteiros As List(Of SupervisorRoteiroWorkForce)


    ''' <summary>
    ''' Limite de Saldo Final de Conta Tesouraria de Agente
    ''' </summary>
    Public Property VlLimiteSangria As Decimal

    ''' <summary>
    ''' Id da Conta Tesourária Vinculada
    ''' </summary>
    Public Property ContaTesourariaVinculadaId As Integer

End Class

''' <summary>
''' Short property names are the serialized keys, so keep them unchanged.
''' </summary>
Public Class SupervisorSupervisorWorkForce

    ''' <summary>
    ''' Id
    ''' </summary>
    Public Property SrId As Integer


    ''' <summary>
    ''' Delete
    ''' </summary>
    Public Property D As Boolean

End Class

''' <summary>
''' Only the route id travels, and any other route data has to come from elsewhere in the
''' response.
''' </summary>
Public Class SupervisorRoteiroWorkForce

    ''' <summary>
    ''' Id
    ''' </summary>
    Public Property RId As Integer

End Class

''' <summary>
''' OffSet points into a partial response, so repeated requests advance it to fetch the next
''' part. TStamp is a Date here, unlike the string timestamps in AuthReqWorkForceIV.
''' </summary>
Public Class AgenciaBaseWorkForceReqII

    ''' <summary>
    ''' TimeStamp das Agências
    ''' </summary>
    Public Property TStamp As Date


    ''' <summary>
    ''' Ponteiro para Resposta Parcial
    ''' </summary>
    Public Property OffSet As Integer

End Class

''' <summary>
''' Each Hash or TStamp field here shares its name with a field of AuthRespWorkForceIV, so
''' renaming either side breaks the pairing. All default to an empty string rather than Nothing,
''' so every key is still serialized when the device has stored no value. The timestamps are
''' strings here, while AgenciaBaseWorkForceReqII carries a Date.
''' </summary>
Public Class AuthReqWorkForceIV
    Inherits AuthReq

    ''' <summary>
    ''' Hash das Configurações Comuns
    ''' </summary>
    Public Property HashConfigsComum As String = ""

    ''' <summary>
    ''' Hash das Configurações do Agente
    ''' </summary>
    Public Property HashConfigsAgente As String = ""

    ''' <summary>
    ''' Hash das Configurações do Supervisor
    ''' </summary>
    Public Property HashConfigsSupervisor As String = ""

    ''' <summary>
    ''' Hash da Tabela de Roteiro com suas Modalidades
    ''' </summary>
    Public Property HashModalidadeRoteiros As String = ""

    ''' <summary>
    ''' Hash das Modalidades
    ''' </summary>
    Public Property HashModalidades As String = ""

    ''' <summary>
    ''' TimeStamp dos Roteiros
    ''' </summary>
    Public Property TStampRoteiros As String = ""


    ''' <summary>
    ''' TimeStamp dos Padrões de Agentes
    ''' </summary>
    Public Property TStampPadroesAgente As String = ""


    ''' <summary>
    ''' TimeStamp das Extrações Oficiais
    ''' </summary>
    Public Property TStampExtracoes As String = ""


    ''' <summary>
    ''' Hash dos Eventos em Destaque
    ''' </summary>
    Public Property HashEventosEmDestaque As String = ""


    ''' <summary>
    ''' Hash dos Grupos Odds
    ''' </summary>
    Public Property HashGruposOdd As String = ""


    ''' <summary>
    ''' Hash das Configurações do Usuário
    ''' </summary>
    Public Property HashConfigsUsuario As String = ""

End Class

''' <summary>
''' Property names are the JSON keys, so renaming one changes the wire format that both the
''' device and the server rely on. Each list or config has its own hash or timestamp, which the
''' device keeps and sends back in AuthReqWorkForceIV at the next login. Data fields have no
''' initializer, so a block absent from the JSON stays Nothing and must be checked before use.
''' Hash and version fields default to an empty string instead.
''' </summary>
Public Class AuthRespWorkForceIV
    Inherits AuthRespBase

    ''' <summary>
    ''' Data do Servidor
    ''' </summary>
    Public Property DataServidor As Date

    ''' <summary>
    ''' Configurações Comuns
    ''' </summary>
    Public Property ConfigsComum As ConfigsWorkForceComumIII

    ''' <summary>
    ''' Hash das Configurações Comuns
    ''' </summary>
    Public Property HashConfigsComum As String = ""

    ''' <summary>
    ''' Configurações do Agente
    ''' </summary>
    Public Property ConfigsAgente As ConfigsWorkForceAgenteIV

    ''' <summary>
    ''' Hash das Configurações do Agente
    ''' </summary>
    Public Property HashConfigsAgente As String = ""

    ''' <summary>
    ''' Configurações do Supervisor
    ''' </summary>
    Public Property ConfigsSupervisor As ConfigsWorkForceSupervisorIII

    ''' <summary>
    ''' Hash das Configurações do Supervisor
    ''' </summary>
    Public Property HashConfigsSupervisor As String = ""

    ''' <summary>
    ''' Lista de Modalidades
    ''' </summary>
    Public Property Modalidades As List(Of ModalidadeWorkForce2)

    ''' <summary>
    ''' Hash da Lista de Modalidades
    ''' </summary>
    Public Property HashModalidades As String = ""


    ''' <summary>
    ''' Lista da Tabela de Roteiro com suas Modalidades
    ''' </summary>
    Public Property ModalidadeRoteiros As List(Of ModalidadeRoteiroWorkForce)

    ''' <summary>
    ''' Hash da Tabela de Roteiro com suas Modalidades
    ''' </summary>
    Public Property HashModalidadeRoteiros As String = ""

    ''' <summary>
    ''' Lista de Roteiros
    ''' </summary>
    Public Property Roteiros As List(Of RoteiroWorkForce)

    ''' <summary>
    ''' TimeStamp dos Roteiros
    ''' </summary>
    Public Property TStampRoteiros As String = ""

    ''' <summary>
    ''' Lista dos Padrões de Agentes
    ''' </summary>
    Public Property PadroesAgente As List(Of PadraoAgenteWorkForce)

    ''' <summary>
    ''' TimeStamp dos Padrões de Agentes
    ''' </summary>
    Public Property TStampPadroesAgente As String = ""

    ''' <summary>
    ''' Extrações Oficiais
    ''' </summary>
    Public Property Extracoes As ExtracoesWorkForce

    ''' <summary>
    ''' Versão da Aplicação Mensagem Checkin
    ''' </summary>
    Public Property VersaoMensagem As String = ""

    ''' <summary>
    ''' Indica se é necessário atualização obrigatória
    ''' </summary>
    Public Property VersaoObrigatoria As Boolean = False

    ''' <summary>
    ''' Url para download da nova versão
    ''' </summary>
    Public Property VersaoUrl As String = ""


    ''' <summary>
    ''' Eventos em Destaque
    ''' </summary>
    Public Property EventosEmDestaque As EventosWorkForce


    ''' <summary>
    ''' Hash dos Eventos em Destaque
    ''' </summary>
    Public Property HashEventosEmDestaque As String = ""


    ''' <summary>
    ''' Lista de Grupos das Odds
    ''' </summary>
    Public Property GruposOdd As List(Of GrupoOdd)

    ''' <summary>
    ''' Hash dos Grupos Odds
    ''' </summary>
    Public Property HashGruposOdd As String = ""


    ''' <summary>
    ''' Lista de Modalidades x Evento
    ''' </summary>
    Public Property ModalidadesEvento As List(Of ModalidadeEvento)


    ''' <summary>
    ''' Configurações do Usuário
    ''' </summary>
    Public Property ConfigsUsuario As ConfigsWorkForceUsuario

    ''' <summary>
    ''' Hash das Configurações do Usuário
    ''' </summary>
    Public Property HashConfigsUsuario As String = ""


    ''' <summary>
    ''' Url de Acesso ao Jobs Web
    ''' </summary>
    Public Property UrlJobsWeb As String = ""

    ''' <summary>
    ''' Relação de Usuários Finais
    ''' </summary>
    Public Property UsuariosFinais As List(Of UsuarioFinal)

End Class

''' <summary>
''' UsuarioId is the only Overridable member, so a derived class may replace it. LoginId
''' defaults to an empty string, while Nome stays Nothing when it is absent from the JSON.
''' </summary>
Public Class UsuarioFinal

    ''' <summary>
    ''' Id
    ''' </summary>
    Public Overridable Property UsuarioId As Integer


    ''' <summary>
    ''' Nome
    ''' </summary>
    Public Property Nome As String

    ''' <summary>
    ''' LoginId
    ''' </summary>
    Public Property LoginId As String = ""

End Class


''' <summary>
''' When the JSON has no Cobertura key, the initializer value PM remains. Label and Script have
''' no default and stay Nothing.
''' </summary>
Public Class BRWidget

    ''' <summary>
    ''' Label
    ''' </summary>
    Public Property [Label] As String

    ''' <summary>
    ''' Cobertura
    ''' </summary>
    Public Property Cobertura As Mercado.ENCobertura = Mercado.ENCobertura.PM

    ''' <summary>
    ''' Script
    ''' </summary>
    Public Property Script As String

End Class

''' <summary>
''' Agente and Agencia have no defaults and stay Nothing when their keys are missing from the
''' JSON.
''' </summary>
Public Class ConfigsWorkForceAgenteIV

    ''' <summary>
    ''' Agente
    ''' </summary>
    Public Property Agente As AgenteWorkForceII

    ''' <summary>
    ''' Agencia
    ''' </summary>
    Public Property Agencia As AgenciaWorkForceII

End Class
