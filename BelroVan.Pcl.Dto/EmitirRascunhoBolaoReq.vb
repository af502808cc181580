''' <summary>
''' Request that names the bolao, agent, user and printer model for a draft.
''' </summary>
Public Class EmitirRascunhoBolaoReq

    Public Property BolaoId As Long

    Public Property AgenteId As Integer

    Public Property UsuarioId As Integer

    Public Property ModeloImpressora As Impressora.ENModelo

End Class
