''' <summary>
''' Wraps a single Motivo string that starts empty rather than Nothing.
''' </summary>
Public Class Motivo

    Property Motivo As String = ""

End Class
