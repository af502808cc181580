' Editable Operador record with an edit date, a TStamp byte array and notes; OperadorId and Nome
' start as empty strings.
Imports System.ComponentModel.DataAnnotations
Public Class Operador
    Public Property OperadorId As String = ""
    ''' <summary>
    ''' RequiredAttribute rejects empty strings by default, so this initializer fails validation
    ''' until Nome is set.
    ''' </summary>
    <Required>
    Public Property Nome As String = ""
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property TokenLocalizador As String
    Public Property Titulo As String
End Class
