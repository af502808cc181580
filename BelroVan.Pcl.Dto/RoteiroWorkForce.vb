''' <summary>
''' Minimal record that pairs a RoteiroId with its Nome.
''' </summary>
Public Class RoteiroWorkForce

    Public Property [RoteiroId] As Int32
    Public Property [Nome] As String

End Class
