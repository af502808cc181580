''' <summary>
''' Wraps a list of BolaoDezenaAtualizacaoWorkForce entries, and the list is Nothing until it is
''' set.
''' </summary>
Public Class BolaoDezenasAtualizacaoWorkForce
    Public Property Bs As List(Of BolaoDezenaAtualizacaoWorkForce)
End Class
