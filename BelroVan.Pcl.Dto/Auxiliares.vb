' Plain data carriers for the ticket-selling modes, user messages, debug and provider messages,
' and push notification requests and replies. GMsg.create is the only logic: it splits an optional
' leading "|tipo|" tag off a raw message into Tipo and Msg. PushNotificacaoReq carries a GMsg as
' its body, plus a list of tag conditions.
Option Compare Text

Public Class ModalidadeZooInfo

    Public Property ModalidadeZooId As Integer
    Public Property Nome As String = ""
    Public Property Sigla As String = ""
    Public Property Ativo As Boolean = False
    Public Property Ordem As String = ""

End Class

Public Class GMsg

    Public Property Tipo As String = ""
    Public Property Msg As String = ""
    Public Property Nsu As String = ""

    ''' <summary>
    ''' msg must not be Nothing, because its Length is read first. Nsu is never set here. Example:
    ''' "|ERR|falha" gives Tipo "ERR" and Msg "falha".
    ''' </summary>
    Public Shared Function create(msg As String) As GMsg
        Dim c As New GMsg
        c.Tipo = ""
        c.Msg = ""

        ' Strings of up to two characters are kept as they are, so "||" becomes Msg "||".
        If msg.Length <= 2 Then
            c.Msg = msg
        Else
            'existe msg padronizada
            Dim i As Int32 = 0
            If msg.Substring(0, 1) = "|" Then
                If msg.Substring(1, 1) = "|" Then
                    ' A leading "||" means an empty tag: "||texto" gives Msg "texto" and Tipo "".
                    i = 2
                Else
                    'procura pipe de fecho
                    i = msg.Substring(1, msg.Length - 1).IndexOf("|")
                    If i > 0 Then
                        c.Tipo = msg.Substring(1, i)
                        i = i + 2
                    Else
                        ' With no closing pipe, the whole string, including its leading pipe,
                        ' becomes Msg.
                        i = 0
                    End If
                End If
            End If
            c.Msg = msg.Substring(i, msg.Length - i)
        End If



        Return c
    End Function

End Class

Public Class GMsgDebug

    Public Property Emissao As DateTime
    Public Property Debug As String
    Public Property Origem As String

    Sub New()

    End Sub

    ''' <summary>
    ''' Stamps the local time of creation. The parameterless constructor leaves Emissao at its
    ''' default value, and Debug and Origem at Nothing.
    ''' </summary>
    Sub New(deb As String, Optional orig As String = "")
        Me.Emissao = DateTime.Now
        Me.Debug = deb
        Me.Origem = orig
    End Sub

End Class

Public Class GMsgContext
    Public Property Entidade As String = ""
    Public Property Conteudo As String = ""
End Class

Public Class GMsgProvedor
    Public Property Emissao As DateTime
    Public Property Conteudo As String = ""
    Public Property Tag As String = ""
    Public Property Temporizado As Boolean = False
    Public Property AoVivo As Boolean = False
End Class

Public Class PushNotificacaoReq
    Public Property Titulo As String
    Public Property Badget As Integer
    Public Property Conteudo As GMsg
    Public Property Conditions As List(Of PushNotificacaoReqCondition)

End Class

Public Class PushNotificacaoReqCondition

    Public Property Tag As String
    Public Property Condition As String
    Public Property Operandos As List(Of String)

End Class

Public Class PushNotificacaoResp
    Public Property Retorno As String
End Class
