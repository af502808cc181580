''' <summary>
''' Carries one detail row of a descarga: its modalidade id and name, corrida, numero, amount and
''' note.
''' </summary>
Public Class DescargaDetalheInfo

    Public Property ModalidadeZooDescargaId As Integer
    Public Property Corrida As String
    Public Property Numero As String
    Public Property VlDescarga As Decimal

    Public Property Observacao As String

    Public Property ModalidadeZooDescargaNome As String

End Class
