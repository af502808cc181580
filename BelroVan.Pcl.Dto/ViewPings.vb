''' <summary>
''' FaixaLotinha repeats FaixaQuininha's tier logic: setting FtPremio or VlApostaMaxima stores their
''' product in VlPremio, which JSON skips, and announces only VlPremio. PingIII and Sessao are plain
''' holders, and Sessao starts with an undefined operating system, empty strings and a user id of 0.
''' </summary>
Public Class FaixaLotinha : Inherits BindableBase
    Public Property QtDezenas As Integer
    Private pFtPremio As Integer
    Private pVlApostaMaxima As Decimal

    Public Property FtPremio As Integer
        Get
            Return pFtPremio
        End Get
        Set(value As Integer)
            pFtPremio = value
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    Public Property VlApostaMaxima As Decimal
        Get
            Return pVlApostaMaxima
        End Get
        Set(value As Decimal)
            pVlApostaMaxima = value
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    ''' <summary>
    ''' Newtonsoft assigns properties through their setters, so deserializing FtPremio and
    ''' VlApostaMaxima rebuilds this value even though it is not serialized.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> _
    Public Property VlPremio As Decimal
End Class

Public Class PingIII
    Public Property Pi As Int64
    Public Property Da As DateTime
    Public Property Us As Integer
    Public Property Di As String = ""
    Public Property Lo As Localizacao
End Class

Public Class Sessao
    Enum ENSO
        NaoDef
        Windows
        Mac
        Ios
        Android
        WinPhone
    End Enum
    Public Property SOId As ENSO = ENSO.NaoDef
    Public Property SOVersao As String = ""
    Public Property AppId As String = ""
    Public Property AppToken As String = ""
    Public Property AppVersao As String = ""
    Public Property LoginId As String = ""
    Public Property UsuarioId As Integer = 0
End Class
