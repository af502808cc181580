''' <summary>
''' One entry in EmitirSenaSorteResp.Detalhes. It ties an extraction id and date to a string
''' selection and exposes its own RetornoProcessamento through IEmitirApostaResp.
''' </summary>
Public Class EmitirSenaSorteRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    #Region " Properties "

    Property ExtracaoId() As Long
    Property ExtracaoData() As Date
    Property Selecao() As String
    Property RetornoProcessamento() As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento

    #End Region

End Class
