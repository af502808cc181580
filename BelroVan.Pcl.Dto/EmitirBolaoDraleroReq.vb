' Request with number selections, one inner integer list per selection, and the target draw ids.
Imports System
Imports System.Collections.Generic

Public Class EmitirBolaoDraleroReq
    Inherits EmitirApostaReqBase

    Public Property Selecoes() As List(Of List(Of Integer))
    Public Property Extracoes() As List(Of Int64)

    Public Sub New()
    End Sub

End Class
