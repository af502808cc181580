''' <summary>
''' Plain data holder for an activity record; Nome, Observacao and TStamp start as Nothing.
''' </summary>
Public Class Atividade
    Public Property AtividadeId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String
End Class
