''' <summary>
''' Roteiro and RoteiroInfo are plain property bags. Roteiro refers to its localidade only by
''' LocalidadeId, while RoteiroInfo also carries the regional and localidade names beside their ids.
''' </summary>
Public Class Roteiro

    Public Property RoteiroId As Integer

    Public Property Nome As String

    Public Property Ativo As Boolean

    Public Property LocalidadeId As Integer

    Public Property Alteracao As Date

    Public Property TStamp() As Byte()

    Public Property Observacao As String
End Class
Public Class RoteiroInfo

    Public Property RoteiroId As Integer

    Public Property Nome As String

    Public Property Ativo As Boolean

    Public Property RegionalId As Integer

    Public Property RegionalNome As String

    Public Property LocalidadeId As Integer

    Public Property LocalidadeNome As String

End Class
