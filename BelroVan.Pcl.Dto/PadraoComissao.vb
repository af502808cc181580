''' <summary>
''' Holds a commission pattern: a default table id, one table id for each weekday from Sunday to
''' Saturday, and two custom dates that each carry their own table id. Nothing here chooses among
''' these ids.
''' </summary>
Public Class PadraoComissao
    Public Property PadraoComissaoId As Int32
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property TabelaComissaoIdPadrao As Int32
    Public Property TabelaComissaoIdDomingo As Int32
    Public Property TabelaComissaoIdSegunda As Int32
    Public Property TabelaComissaoIdTerca As Int32
    Public Property TabelaComissaoIdQuarta As Int32
    Public Property TabelaComissaoIdQuinta As Int32
    Public Property TabelaComissaoIdSexta As Int32
    Public Property TabelaComissaoIdSabado As Int32
    ''' <summary>
    ''' An unset custom date stays at DateTime.MinValue and an unset paired id stays at 0.
    ''' </summary>
    Public Property TabelaComissaoDataCustomizada1 As DateTime
    Public Property TabelaComissaoIdDataCustomizada1 As Int32
    Public Property TabelaComissaoDataCustomizada2 As DateTime
    Public Property TabelaComissaoIdDataCustomizada2 As Int32
End Class
