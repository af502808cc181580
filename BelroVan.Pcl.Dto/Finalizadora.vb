''' <summary>
''' The Shared, writable fields set FinalizadoraIdEspecie to 1 and FinalizadoraIdSaldoCC to 5 for
''' every caller. Instances start with Ativo False and keep Ordem as a string.
''' </summary>
Public Class Finalizadora

    Public Shared FinalizadoraIdEspecie As Integer = 1
    Public Shared FinalizadoraIdSaldoCC As Integer = 5

    Property FinalizadoraId As Integer

    Property Nome As String

    Property Ativo As Boolean = False

    Property Alteracao As Date

    Property TStamp As Byte()

    Property Observacao As String

    Property Ordem As String

End Class
