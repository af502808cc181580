''' <summary>
''' Lighter EventoTesouraria view without Ativo, TStamp, Alteracao or Observacao. Tipo defaults to
''' Debito and Interno to False.
''' </summary>
Public Class EventoTesourariaInfo
    Public Property EventoTesourariaId As Integer
    Public Property Nome As String
    Public Property Ordem As String
    Public Property Tipo As EventoTesouraria.ENTipo = EventoTesouraria.ENTipo.Debito
    Public Property Interno As Boolean = False
    Public Property Operadoras As String
End Class
