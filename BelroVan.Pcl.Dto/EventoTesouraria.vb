''' <summary>
''' Holds one treasury event record with its ENTipo, Interno flag and Operadoras text, and supplies
''' a fixed list of event ids.
''' </summary>
Public Class EventoTesouraria
    ''' <summary>
    ''' The numbers are explicit and not contiguous: 3 is absent and declaration order differs from
    ''' value order. Stored integers must therefore keep these numbers, not positions.
    ''' </summary>
    Public Enum ENTipo
        Debito = 0
        Credito = 1
        Transferencia = 2
        SuprimentoEspecie = 8
        SuprimentoBonus = 4
        RetiradaEspecie = 6
        RetiradaBonus = 7
        CambioPremio = 5
    End Enum

    Public Property EventoTesourariaId As Integer
    Public Property Nome As String
    Public Property Ativo As Boolean = False
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String
    Public Property Ordem As String
    Public Property Tipo As ENTipo = ENTipo.Debito
    Public Property Interno As Boolean = False
    Public Property Operadoras As String

    ''' <summary>
    ''' Builds a new list of four fixed ids on every call, so changes made by one caller never reach
    ''' another.
    ''' </summary>
    Public Shared Function GetEventosTesourariaDeComissoes() As List(Of Integer)
        Dim l As New List(Of Integer)
        l.Add(3)
        l.Add(120)
        l.Add(123)
        l.Add(185)

        Return l
    End Function

End Class
