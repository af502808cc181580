''' <summary>
''' Modes Normal, Treinamento and PreVenda with fixed numeric values, and an interface requiring a
''' RetornoProcessamento property.
''' </summary>
Public Enum ENModoOperacao
	Normal = 0
	Treinamento = 1
	PreVenda = 2
End Enum

Public Interface IEmitirApostaResp

	Property RetornoProcessamento As RetornoProcessamento

End Interface
