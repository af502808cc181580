Public Class Erro

    Public Property Mensagem As String = "" 'Mensagem para o usuário
    Public Property Interno As String = "" 'Mensagem não técnica para os desenvolvedores
    ''' <summary>
    ''' Unlike the string fields, this list starts as Nothing, not empty.
    ''' </summary>
    Public Property Detalhes As List (Of ErroDetalhe)

End Class
