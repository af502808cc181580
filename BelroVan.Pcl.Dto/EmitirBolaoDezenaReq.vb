' Request to issue a bet against one BolaoDezenaId, with the chosen selections as strings.
Imports System
Imports System.Collections.Generic

Public Class EmitirBolaoDezenaReq
    Inherits EmitirApostaReqBase

    Public Property BolaoDezenaId() As Int64
    Public Property Selecao() As List(Of String)

    Public Sub New()
    End Sub

End Class
