''' <summary>
''' Holds a named Config string plus TStamp bytes, Alteracao date and Observacao.
''' </summary>
Public Class Config

    Property ConfigId As String

    Property Nome As String

    Property Config As String

    Property TStamp As Byte()

    Property Alteracao As Date

    Property Observacao As String

End Class
