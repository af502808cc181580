''' <summary>
''' One error item with Campo, Codigo, Mensagem and Interno, all defaulting empty.
''' </summary>
Public Class ErroDetalhe

    Public Property Campo As String = ""
    Public Property Codigo As String = ""
    Public Property Mensagem As String = ""
    Public Property Interno As String = ""

End Class
