' Two plain data shapes for a permission group: the full record, and a reduced one that keeps only
' the id, name and active flag.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class GrupoPermissao

    Public Property GrupoPermissaoId As String
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String

End Class

Public Class GrupoPermissaoInfo

    Public Property GrupoPermissaoId As String
    Public Property Nome As String
    Public Property Ativo As Boolean

End Class
