' Carries one descarga record as plain settable properties. It holds the record's own fields,
' display names taken from related records (extracao, grupo de risco, usuario) and a list of
' DescargaDetalheInfo rows.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class DescargaInfo

    Public Property DescargaId As Integer
    Public Property Emissao As Date
    Public Property ExtracaoId As Long
    Public Property GrupoRiscoZooId As Integer
    Public Property VlDescarga As Decimal
    Public Property QtDescarga As Integer
    Public Property UsuarioId As Integer
    Public Property Observacao As String
    Public Property Aceite As Date
    Public Property NsuAceite As String

    Public Property ExtracaoNome As String
    Public Property ExtracaoData As Date
    Public Property GrupoRiscoZooNome As String
    ''' <summary>
    ''' Only UsuarioNome starts as an empty string. The other strings and Detalhes start as Nothing,
    ''' so a caller must create the list before adding rows.
    ''' </summary>
    Public Property UsuarioNome As String = ""

    Public Property TipoDescarga As GrupoRiscoZoo.ENTipoDescarga

    Public Property EmailDescarga As String
    Public Property ApiDescarga As String

    Public Property Detalhes As List(Of DescargaDetalheInfo)

End Class
