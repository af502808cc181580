''' <summary>
''' Adds FaixaSelecao, nested lists of integer selections and extraction ids to the base bet
''' request.
''' </summary>
Public Class EmitirSenaSorteReq
    Inherits EmitirApostaReqBase

    #Region " Properties "

    Property FaixaSelecao() As Integer
    Property Selecoes() As List(Of List(Of Integer))
    Property Extracoes() As List(Of Long)

    #End Region

End Class
