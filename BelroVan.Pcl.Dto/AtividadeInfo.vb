''' <summary>
''' Lançamentos contábeis têm uma finalidade.
''' Uma programação orçamentária tem uma atividade principal.
''' </summary>
Public Class AtividadeInfo
Public Property AtividadeId As Integer
Public Property Nome As String
''' <summary>
''' Defaults to False, so a new activity is inactive unless set.
''' </summary>
Public Property Ativo As Boolean
End Class
