''' <summary>
''' Carries only the id, Nome and Config text of Config, without TStamp, Alteracao or Observacao.
''' </summary>
Public Class ConfigInfo

    Property ConfigId As String
    Property Nome As String
    Property Config As String

End Class
