''' <summary>
''' Carries an app token, a version and four hash strings, each initialized empty so none starts as
''' Nothing.
''' </summary>
Public Class AuthReqWebPublicApp2
    Public Property AppToken As String = ""
    Public Property AppVersao As String = ""
    Public Property HashModalidadeRoteiros As String = ""
    Public Property HashModalidades As String = ""
    Public Property HashEventosEmDestaque As String = ""
    Public Property HashGruposOdd As String = ""

End Class
