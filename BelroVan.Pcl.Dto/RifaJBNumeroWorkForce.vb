''' <summary>
''' Pairs a GrupoRifa string, empty by default, with a Faixas list that is left as Nothing.
''' </summary>
Public Class RifaJBNumeroWorkForce
    Public Sub New()
        GrupoRifa = ""
    End Sub

    Public Property GrupoRifa As String
    Public Property Faixas As List(Of RifaJBNumeroWorkForceFaixa)

End Class
