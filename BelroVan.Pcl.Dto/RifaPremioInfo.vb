''' <summary>
''' The same prize fields as RifaPremio without ApostaId, used by RifaInfo.Premios, with matching
''' defaults.
''' </summary>
Public Class RifaPremioInfo

    Public Property Premio As String = ""

    Public Property Tipo As RifaPremio.ENTipo = RifaPremio.ENTipo.Valor

    Public Property Valor As Decimal = 0

    Public Property Objeto As String = ""

    Public Property Numero As String = ""

End Class
