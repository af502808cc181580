''' <summary>
''' Adds a list of ClubeTimeCerto selections and extraction ids to the base bet request.
''' </summary>
Public Class EmitirTimeCertoReq
    Inherits EmitirApostaReqBase

    #Region " Properties "

    Property Selecoes() As List(Of ClubeTimeCerto)
    Property Extracoes() As List(Of Long)

    #End Region

End Class
