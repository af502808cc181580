''' <summary>
''' Holds a long DocumentoId, Criacao and Descarte dates, Conteudo text with its TipoConteudo and
''' ConteudoId, a long ContinuacaoId, TStamp bytes and Observacao.
''' </summary>
Public Class Documento

    Property DocumentoId As Long

    Property Criacao As Date

    Property Descarte As Date

    Property TipoConteudo As String

    Property ConteudoId As String

    Property Conteudo As String

    Property ContinuacaoId As Long

    Property Alteracao As Date

    Property TStamp As Byte()

    Property Observacao As String

End Class
