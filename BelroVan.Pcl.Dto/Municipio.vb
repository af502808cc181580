''' <summary>
''' Data holder with integer MunicipioId, a string EstadoId reference and CdIbge text; Ativo starts
''' False and TStamp starts as Nothing.
''' </summary>
Public Class Municipio
    Public Property MunicipioId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = False
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    Public Property EstadoId As String = ""
    Public Property Atualizacao As String = ""
    Public Property CdIbge As String = ""
End Class
