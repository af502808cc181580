Public Class EmitirSuperRifaReq
    Inherits EmitirApostaReqBase

    #Region " Properties "

    ''' <summary>
    ''' Draw ids, and in Selecoes the chosen milhares.
    ''' </summary>
    Property Extracoes() As List(Of Long)
    Property Selecoes() As List(Of Integer)

    #End Region

End Class
