''' <summary>
''' One entry in EmitirSuperRifaResp.Detalhes, holding an extraction id, date, string selection and
''' RetornoProcessamento through IEmitirApostaResp. The constructor sets Mensagem to an empty
''' string, so readers never meet Nothing on a fresh instance.
''' </summary>
Public Class EmitirSuperRifaRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    #Region " Constructors "

    Sub New()

        Mensagem = ""

    End Sub

    #End Region

    #Region " Properties "

    Property ExtracaoId() As Long
    Property ExtracaoData() As Date
    Property Selecao() As String
    Property Mensagem() As String
    Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

    #End Region

End Class
