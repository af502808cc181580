Public Class EmitirSuperRifaReq
    Inherits EmitirApostaReqBase

    #Region " Properties "

    ''' <summary>
    ''' Only draw ids are sent; this request carries no selection list.
    ''' </summary>
    Property Extracoes() As List(Of Long)

    #End Region

End Class
