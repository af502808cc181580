' Extends the base bet request with a BolaoId and a list of per-event scores.
Imports System.Collections.Generic

Public Class EmitirBolaoReq : Inherits EmitirApostaReqBase

    Public Property BolaoId As Long

    Public Property Eventos As List(Of EmitirBolaoEvento)

End Class
