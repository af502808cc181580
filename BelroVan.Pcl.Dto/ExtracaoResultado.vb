''' <summary>
''' Result-only subset of an extraction. The status defaults to AConfirmar and the strings default
''' to empty.
''' </summary>
Public Class ExtracaoResultado
    Property Resultado As String = ""
    Property ResultadoCompleto As String = ""
    Property StatusResultado As Extracao.ENStatusResultado = Extracao.ENStatusResultado.AConfirmar
    Property DataResultado As Date
End Class
