' Result view of an extraction. ExtracaoLabel joins Data and Nome in the same way as ExtracaoInfo,
' and Newtonsoft serialization skips it.
Imports Newtonsoft.Json

Public Class ExtracaoResultadoInfo
    Property ExtracaoId As Long
    Property Data As DateTime
    Property Tipo As Extracao.ENTipo
    ''' <summary>
    ''' Unlike the other strings here, Resultado and Resultados start as Nothing.
    ''' </summary>
    Property Resultado As String
    Property ResultadoCompleto As String = ""
    Property Nome As String = ""

    Property Resultados As List(Of String)
    Property Tag As String = ""

    <JsonIgnore()>
    Public ReadOnly Property ExtracaoLabel As String
        Get
            Return Data.ToString("dd/MM/yy HH:mm") & " " & Nome
        End Get
    End Property

End Class
