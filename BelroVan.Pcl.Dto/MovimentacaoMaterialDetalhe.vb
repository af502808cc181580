' Data object for one material line with serial, quantity and values.
Imports Newtonsoft.Json

Public Class MovimentacaoMaterialDetalhe

    Public Property MaterialId As Integer

    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property Serial As String = ""

    Public Property Quantidade As Decimal
    Public Property ValorUnitario As Decimal
    ''' <summary>
    ''' Stored as given; nothing here derives it from Quantidade times ValorUnitario.
    ''' </summary>
    Public Property ValorTotal As Decimal
    Public Property Observacao As String

End Class
