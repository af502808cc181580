''' <summary>
''' Pair of a string Key and an untyped Object Value, used in the log Bags lists. It is created
''' empty or with both set.
''' </summary>
Public Class KeyValue

    Public Sub New()
        'Normal Create
    End Sub

    Public Sub New(ByVal k As String, ByVal v As Object)
        Key = k
        Value = v
    End Sub

    Public Property Key As String
    Public Property Value As Object

End Class
