''' <summary>
''' Subset of Finalizadora without Alteracao, TStamp or Observacao, where Ativo also starts False.
''' </summary>
Public Class FinalizadoraInfo

    Property FinalizadoraId As Integer

    Property Nome As String

    Property Ativo As Boolean = False

    Property Ordem As String

End Class
