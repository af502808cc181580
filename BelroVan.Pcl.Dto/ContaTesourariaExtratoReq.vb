''' <summary>
''' Request holding an Inicio to Final date range plus a ContasIn string.
''' </summary>
Public Class ContaTesourariaExtratoReq
    Public Property Inicio As Date
    Public Property Final As Date
    Public Property ContasIn As String
End Class
