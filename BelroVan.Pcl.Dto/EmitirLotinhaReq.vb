' Lotinha request holding a FaixaSelecao integer, number selections as nested integer lists, and
' the target draw ids.
Imports System
Imports System.Collections.Generic

Public Class EmitirLotinhaReq
    Inherits EmitirApostaReqBase

    Public Property FaixaSelecao As Int32
    Public Property Selecoes() As List(Of List(Of Integer))
    Public Property Extracoes() As List(Of Int64)

    Public Sub New()
    End Sub

End Class
