''' <summary>
''' String pair of Info and Valor, created empty or with both set by the two-argument constructor.
''' </summary>
Public Class InfoValor

    Public Sub New()
        'Normal
    End Sub

    Public Sub New(ByVal i As String, ByVal v As String)
        Info = i
        Valor = v
    End Sub

    Public Property Info As String
    Public Property Valor As String

End Class
