''' <summary>
''' Carries only Rifa's result fields with the same defaults, so StatusResultado starts at
''' AConfirmar.
''' </summary>
Public Class RifaResultado

    Public Property Resultado As String = ""

    Public Property StatusResultado As Rifa.ENStatusResultado = Rifa.ENStatusResultado.AConfirmar

    Public Property DataResultado As Date

    Public Property ObservacaoResultado As String = ""

End Class
