''' <summary>
''' Marks the bet-issuing requests (EmitirApostaReqBase).
''' </summary>
Public Interface IEmitirApostaReq

End Interface
