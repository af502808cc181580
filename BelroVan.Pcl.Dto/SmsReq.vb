' Carries SMS request data; strings start empty, while Validade and Bags keep type defaults.
Imports System.Collections.Generic

Public Class SmsReq

    Public Property Tipo As String = ""

    Public Property Destinatario As String = ""

    Public Property Conteudo As String = ""

    Public Property Validade As Date

    Public Property Bags As List(Of KeyValue)

End Class
