''' <summary>
''' Flat client summary pairing its ContaTesourariaId with that account's name.
''' </summary>
Public Class ClienteInfo

    Public Property ClienteId As Integer

    Public Property Ativo As Boolean

    Public Property Nome As String

    Public Property ContaTesourariaId As Integer

    Public Property ContaTesourariaNome As String

End Class
