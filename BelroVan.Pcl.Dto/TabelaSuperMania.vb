''' <summary>
''' Settings nest three levels: the table holds bands in Faixas, and each band holds
''' AcertoSuperMania entries. The factory creates only the outer empty list.
''' </summary>
Public Class TabelaSuperMania
    Public Shared Function CriarTabelaSuperMania() As TabelaSuperMania
        Return New TabelaSuperMania() With {.Faixas=new List(Of FaixaSuperMania)()}
    End Function

    Public Property Permitido As Boolean = False
    Public Property VlApostaMinima As Decimal = 0
    Public Property VlApostaMaxima As Decimal = 0
    Public Property VlApostaAConfirmar As Decimal = 0
    Public Property UrlConsultaAposta As String = ""

    Public Property Faixas As List(Of FaixaSuperMania)
End Class

''' <summary>
''' One band per quantity of numbers with its own maximum stake; Acertos starts as Nothing.
''' </summary>
Public Class FaixaSuperMania
    Inherits BindableBase

    Public Property QtDezenas As Integer
    Public Property VlApostaMaxima As Decimal = 0

    Public Property Acertos As List(Of AcertoSuperMania)
End Class

''' <summary>
''' Pairs a count of numbers with its prize factor.
''' </summary>
Public Class AcertoSuperMania
    Inherits BindableBase

    Public Property QtDezenas As Integer
    Public Property FtPremio As Integer
End Class
