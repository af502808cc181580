''' <summary>
''' Data holder for one e-mail entry; strings start empty and Tipo starts as Principal.
''' </summary>
Public Class Email
    Public Property Nome As String = ""
    Public Property Tipo As ENTipo = ENTipo.Principal
    Public Property Endereco As String = ""
    Public Enum ENTipo
        Principal
        Secundario
    End Enum
End Class
