''' <summary>
''' Describes a token tied to an app id, with its own two-value status, a secret, a byte-array stamp
''' and a change time.
''' </summary>
Public Class AppToken
    Public Enum ENStatus As Integer
        Inativo
        Ativo
    End Enum

    Public Property AppToken As String = ""
    ''' <summary>
    ''' AppId has no initializer, so it starts as Nothing while the other strings start empty.
    ''' </summary>
    Public Property AppId As String
    Public Property Status As ENStatus
    Public Property Secret As String = ""
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String = ""
End Class
