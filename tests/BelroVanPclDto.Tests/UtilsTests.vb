''' <summary>
''' Pins Utils' static helpers: safe division, truncation, joining of number selections, tag lookup,
''' the visibility state of an odd and server-to-local time conversion. The time test changes the
''' shared ServerUtcOffSetS and restores it in Finally, so later tests see the original offset.
''' </summary>
Public Class UtilsTests

    <Theory>
    <InlineData(10, 4, 2.5)>
    <InlineData(10, 0, 0)>
    Public Sub TryDiv_DividesOrGivesZeroForZeroDivisor(cima As Decimal, baixo As Decimal, esperado As Decimal)
        ' A zero divisor yields 0 instead of raising an error; 10 over 4 gives 2.5.
        Assert.Equal(esperado, Utils.TryDiv(cima, baixo))
    End Sub

    ''' <summary>
    ''' Values arrive as strings parsed with the invariant culture, since attribute arguments cannot
    ''' be Decimal. Cutting goes toward zero: -1.239 gives -1.23, not -1.24.
    ''' </summary>
    <Theory>
    <InlineData("1.239", 2, "1.23")>
    <InlineData("-1.239", 2, "-1.23")>
    <InlineData("123456789.129", 2, "123456789.12")>
    Public Sub Truncate_CutsDecimalsWithoutRounding(valor As String, precisao As Integer, esperado As String)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Assert.Equal(Decimal.Parse(esperado, inv), Utils.Truncate(Decimal.Parse(valor, inv), precisao))
    End Sub

    <Fact>
    Public Sub SelecaoList2String_JoinsNumbersAndGroups()
        ' Numbers take the given format and join with "-", an empty list gives "", and nested
        ' lists join groups with "|".
        Assert.Equal("01-02-03", Utils.SelecaoList2String(New List(Of Integer) From {1, 2, 3}, "00"))
        Assert.Equal("", Utils.SelecaoList2String(New List(Of Integer), "00"))
        Dim grupos As New List(Of List(Of Integer)) From {New List(Of Integer) From {1, 2}, New List(Of Integer) From {3}}
        Assert.Equal("01-02|03", Utils.SelecaoList2String(grupos, "00"))
    End Sub

    <Theory>
    <InlineData("A:1#GRPRIFA:7#B:2", "grprifa", "7")>
    <InlineData("A:1#B:2", "GRPRIFA", "x")>
    Public Sub GetTagValue_FindsKeyIgnoringCaseElseDefault(tag As String, chave As String, esperado As String)
        ' Entries split on "#" and key from value on ":". The key matches regardless of case, and
        ' a missing key returns the default.
        Assert.Equal(esperado, Utils.GetTagValue(tag, chave, "x"))
    End Sub

    <Theory>
    <InlineData(1, True, EventoOdd.ENStatus.Aberta, True, EventoOdd.ENStatusMercado.ACTIVE, EventoOdd.ENEstadoOdd.Invisivel)>
    <InlineData(2, False, EventoOdd.ENStatus.Aberta, True, EventoOdd.ENStatusMercado.ACTIVE, EventoOdd.ENEstadoOdd.Invisivel)>
    <InlineData(2, True, EventoOdd.ENStatus.Fechada, True, EventoOdd.ENStatusMercado.ACTIVE, EventoOdd.ENEstadoOdd.Invisivel)>
    <InlineData(2, True, EventoOdd.ENStatus.Aberta, False, EventoOdd.ENStatusMercado.ACTIVE, EventoOdd.ENEstadoOdd.VisivelInativa)>
    <InlineData(2, True, EventoOdd.ENStatus.Aberta, True, EventoOdd.ENStatusMercado.ACTIVE, EventoOdd.ENEstadoOdd.VisivelAtiva)>
    <InlineData(2, True, EventoOdd.ENStatus.Aberta, True, EventoOdd.ENStatusMercado.SUSPENDED, EventoOdd.ENEstadoOdd.Invisivel)>
    <InlineData(2, True, EventoOdd.ENStatus.Aberta, True, EventoOdd.ENStatusMercado.INACTIVE, EventoOdd.ENEstadoOdd.VisivelInativa)>
    Public Sub GetEstadoOdd_FollowsPriceStatusAndMarket(co As Decimal, disponivel As Boolean, st As EventoOdd.ENStatus, validalive As Boolean, stsm As EventoOdd.ENStatusMercado, esperado As EventoOdd.ENEstadoOdd)
        Dim odd As New EventoOddRootWorkForce With {.Co = co, .A = disponivel, .St = st, .StsM = stsm}
        ' A price of 1 hides an open odd. Unavailable, closed or suspended also hide it, while
        ' validalive False or an inactive market leave it visible but inactive.
        Assert.Equal(esperado, Utils.GetEstadoOdd(odd, validalive))
    End Sub

    <Fact>
    Public Sub DateServer2Local_MovesByOffsetDifference()
        Dim antes = Utils.ServerUtcOffSetS
        Try
            ' With the server offset three above the local one, 12:00 server time must become
            ' 09:00 locally.
            Utils.ServerUtcOffSetS = Utils.LocaUtcOffSetS() + 3
            Assert.Equal(New Date(2024, 5, 10, 9, 0, 0), Utils.DateServer2Local(New Date(2024, 5, 10, 12, 0, 0)))
        Finally
            Utils.ServerUtcOffSetS = antes
        End Try
    End Sub

End Class
