' Plain data holder with an integer id, a name, an active flag and a string Tag.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class PadraoAgenteInfo

    Public Property PadraoAgenteId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Tag As String

End Class
