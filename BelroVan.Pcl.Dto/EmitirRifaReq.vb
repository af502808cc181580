''' <summary>
''' Adds a rifa id and a list of string selections to the base bet request.
''' </summary>
Public Class EmitirRifaReq
    Inherits EmitirApostaReqBase

    #Region " Properties "

    Property RifaId() As Long
    Property Selecao() As List(Of String)

    #End Region

End Class
