''' <summary>
''' Asks for a payment on a bet. It defaults to a prize payment with an empty Nsu, and both
''' validation-skipping flags start False, so skipping a check needs an explicit True.
''' FinalizadoraId is Overridable in subclasses.
''' </summary>
Public Class PagamentoApostaReq

    Public Property Tipo As PagamentoAposta.ENTipo = PagamentoAposta.ENTipo.Premio
    Public Property ApostaId As Long
    Public Property AgenciaId As Integer
    Public Property AgenteId As Integer
    Public Property VlPagamento As Decimal
    Public Overridable Property FinalizadoraId As Integer
    Public Property UsuarioId As Integer
    Public Property Observacao As String
    Public Property Nsu As String = ""
    Public Property ByPassValidade As Boolean = False
    Public Property StatusValidacaoDispensada As Boolean = False


End Class
