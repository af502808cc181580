' Dezena request: the base request plus selected numbers, extraction ids and a Corridas string
' that starts empty.
Imports System
Imports System.Collections.Generic

Public Class EmitirRifaDezenaReq
    Inherits EmitirApostaReqBase

    Public Property Corridas As String = ""

    Public Property Selecoes As List(Of Integer)

    Public Property Extracoes As List(Of Int64)

End Class
