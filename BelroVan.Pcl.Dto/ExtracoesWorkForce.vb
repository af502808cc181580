''' <summary>
''' Carries a list of ExtracaoWorkForce and a TStamp string that defaults to empty.
''' </summary>
Public Class ExtracoesWorkForce
    Public Property Extracoes As List(Of ExtracaoWorkForce)
    Public Property TStamp As String = ""
End Class
