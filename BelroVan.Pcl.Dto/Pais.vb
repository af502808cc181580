''' <summary>
''' Holds a Pais record as plain properties; its four string properties start empty rather than
''' Nothing, and Ativo starts False.
''' </summary>
Public Class Pais
#Region "Propriedades"
    Public Property PaisId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = False
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property IsoA2 As String = ""
    Public Property IsoA3 As String = ""
    Public Property IsoN As Integer
#End Region
End Class
