''' <summary>
''' Record for a raffle location, with a TStamp byte array stored alongside the Alteracao time.
''' </summary>
Public Class PracaRifa
    Public Property PracaRifaId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = True
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property Ordem As String = ""
End Class
