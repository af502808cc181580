' Carries email request data as settable properties, with every string starting empty rather than
' Nothing.
Imports System.Collections.Generic

Public Class EmailReq

    Public Property Tipo As String = ""

    Public Property EmailEmitente As String = ""

    Public Property NomeEmitente As String = ""

    Public Property EmailDestinatario As String = ""

    Public Property Assunto As String = ""

    Public Property Corpo As String = ""

    Public Property CorpoHtml As String = ""

    ''' <summary>
    ''' No initializer, so Bags stays Nothing until assigned.
    ''' </summary>
    Public Property Bags As List(Of KeyValue)

End Class
