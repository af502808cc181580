''' <summary>
''' What the agent chose when confirming a bet: where the slip goes, the client's phone and the
''' paid follow-up services (SigaMe by SMS or Telegram, as allowed by PadraoAgente).
''' </summary>
Public Class ConfigConfirmacaoAposta
    Public Property DestinoSlip As Aposta.ENDestinoSlip = Aposta.ENDestinoSlip.Impressao
    Public Property NumeroTelefone As String = ""
    Public Property SigaMeSms As Boolean
    Public Property SigaMeTelegram As Boolean
    Public Property SigaMeSmsCusto As Decimal

    ''' <summary>
    ''' Tags for the request's Processamento, e.g. "#sigamesms#" when SMS follow-up was chosen.
    ''' </summary>
    Public Function GetProcessamento() As String
        Dim s As String = ""
        If SigaMeSms Then s &= "#sigamesms#"
        If SigaMeTelegram Then s &= "#sigametelegram#"
        Return s
    End Function

    ''' <summary>
    ''' Cost of the chosen services, passed on to the client; only the SMS follow-up is charged.
    ''' </summary>
    Public Function GetCustoServicos() As Decimal
        If SigaMeSms Then Return SigaMeSmsCusto
        Return 0
    End Function
End Class
