' Two plain data shapes for a profile group: the full record, and a reduced one that carries only
' the id, name and active flag.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class GrupoPerfil

    Public Property GrupoPerfilId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String

End Class

Public Class GrupoPerfilInfo

    Public Property GrupoPerfilId As String
    Public Property Nome As String
    Public Property Ativo As Boolean

End Class
