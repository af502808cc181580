''' <summary>
''' Cadastro de Regionais
''' </summary>
Public Class Regional
    ''' <summary>
    ''' RegionalInfo repeats this, Nome and Ativo, dropping the audit fields below.
    ''' </summary>
    Public Property RegionalId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean

    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String

End Class
