''' <summary>
''' Checks values that the DTOs derive on read: amount totals, debtor and sign labels, odd keys and
''' labels, coverage by market id, bolão winner and permissions, zoo draw blocks, and static
''' catalogues of bet types, clubs and status names. Each case builds an object with an initializer
''' and reads a computed member, so the asserts fix the formulas with worked numbers.
''' </summary>
Public Class RegrasTests

    <Theory>
    <InlineData("12345", "5", 1)>
    <InlineData("1234567890", "10", 3)>
    Public Sub FaixaZoo_LastDrawAndBlocks(corridas As String, ultima As String, blocos As Integer)
        ' "0" as the last draw reads as 10, and CorridasMaximo is the string length. In both cases
        ' the last block spans all draws: Fator 1 for five draws, and Fator 2 after blocks 12345
        ' and 67890 for ten.
        Dim f As New TabelaZooFaixaM With {.Corridas = corridas}
        Assert.Equal(ultima, f.getLastCorrida())
        Assert.Equal(corridas.Length, f.CorridasMaximo)
        Dim b = f.GetBlocos()
        Assert.Equal(blocos, b.Count)
        Assert.Equal(corridas, b.Last.Corridas)
        Assert.Equal(If(blocos = 3, 2, 1), b.Last.Fator)
        If blocos = 3 Then
            Assert.Equal("12345", b(0).Corridas)
            Assert.Equal("67890", b(1).Corridas)
        End If
    End Sub

    <Theory>
    <InlineData("12345", "B1")>
    <InlineData("67", "B2")>
    <InlineData("1234567", "B1eB2")>
    Public Sub GetCorridasBlocoLabel_ByFirstDrawOrLength(corridas As String, esperado As String)
        ' DDZ and TDZ must give the same label: 12345 is B1, 67 is B2, and a string reaching into
        ' both is B1eB2.
        Assert.Equal(esperado, TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas))
        Assert.Equal(esperado, TabelaZooFaixaTDZ.GetCorridasBlocoLabel(corridas))
    End Sub

    <Fact>
    Public Sub ApostaInfo_TotalsFromAmounts()
        ' Commission 5 + 3 = 8, agent net 100 − 30 − 8 = 62, the inverted balance negates 25, and
        ' prize plus refund is 40 + 2 = 42. The pivot net is 100 − 30 − 10 − 5 = 55.
        Dim a As New ApostaInfo With {.VlApostaBruta = 100, .VlPago = 30, .VlComissaoColocacao = 5, .VlComissaoVenda = 3,
            .VlSaldo = 25, .VlPremio = 40, .VlDevolucao = 2}
        Assert.Equal(8D, a.VlComissaoTotal)
        Assert.Equal(62D, a.VlLiquidoAgente)
        Assert.Equal(-25D, a.VlSaldoInvertido)
        Assert.Equal(42D, a.VlPremioEDevolucao)
        Dim p As New ApostaPivotInfo With {.VlApostaBruta = 100, .VlPago = 30, .VlComissaoColocacao = 10, .VlComissaoVenda = 5}
        Assert.Equal(55D, p.VlLiquidoAgente)
    End Sub

    <Theory>
    <InlineData(150, "Agt Deve")>
    <InlineData(-150, "Oper Deve")>
    <InlineData(0, "")>
    Public Sub PrestacaoContas_DebtorBySign(saldo As Decimal, esperado As String)
        ' A positive balance reads "Agt Deve", a negative one "Oper Deve" and zero is empty, for
        ' initial and final alike.
        Dim p As New PrestacaoContas With {.VlSaldoFinal = saldo, .VlSaldoInicial = saldo}
        Assert.Equal(esperado, p.DevedorFinal)
        Assert.Equal(esperado, p.DevedorInicial)
    End Sub

    <Fact>
    Public Sub AgenciaDetalhePrestacaoContas_VlOutrosIsCreditsLessDebits()
        Assert.Equal(110D, New AgenciaDetalhePrestacaoContas With {.VlCreditos = 150, .VlDebitos = 40}.VlOutros)
        Assert.Equal(-10D, New AgenciaDetalhePrestacaoContas With {.VlCreditos = 30, .VlDebitos = 40}.VlOutros)
    End Sub

    <Theory>
    <InlineData(150, 150, "CR")>
    <InlineData(-150, 150, "DB")>
    Public Sub LancamentoTesourariaPivot_MagnitudeAndSign(valor As Decimal, contabil As Decimal, sinal As String)
        ' ValorContabil is the magnitude, 150 for either sign. Sinal gives CR for positive and DB
        ' for negative.
        Dim l As New LancamentoTesourariaPivotInfo With {.Valor = valor}
        Assert.Equal(contabil, l.ValorContabil)
        Assert.Equal(sinal, l.Sinal)
    End Sub

    <Theory>
    <InlineData(9999, Mercado.ENCobertura.PM)>
    <InlineData(10000, Mercado.ENCobertura.AV)>
    Public Sub Cobertura_ByMarketId(id As Integer, esperado As Mercado.ENCobertura)
        ' 9999 maps to PM and 10000 to AV. The static GetCobertura and the odd's Cobertura must
        ' agree.
        Assert.Equal(esperado, Mercado.GetCobertura(id))
        Assert.Equal(esperado, New EmitirApostaOdd With {.MercadoId = id}.Cobertura)
    End Sub

    <Fact>
    Public Sub OddKeysAndLabel()
        ' Keys join ids and odd with dots; a LogEvento without EventoId gives an empty key.
        Assert.Equal("10.3.1.", New EmitirApostaOdd With {.EventoId = 10, .MercadoId = 3, .Odd = "1"}.Chave)
        Assert.Equal("12.3.1.5.A", New LogEvento With {.EventoId = 12, .MercadoId = 3, .Odd = "1.5", .Faixa = "A"}.Chave)
        Assert.Equal("", New LogEvento With {.MercadoId = 3}.Chave)
        Dim o As New EventoOddRootWorkForce With {.NmG = "Gols", .NmM = "Total", .Nm = "Mais"}
        Assert.Equal("Gols: Mais Total", o.GetLabel())
        ' When NmM equals NmG apart from case, the market name is left out of the label.
        o.NmM = "GOLS"
        Assert.Equal("Gols: Mais", o.GetLabel())
    End Sub

    <Theory>
    <InlineData(2, 1, EmitirBolaoEvento.ENVencedor.Casa)>
    <InlineData(1, 1, EmitirBolaoEvento.ENVencedor.Empate)>
    <InlineData(0, 3, EmitirBolaoEvento.ENVencedor.Fora)>
    Public Sub BolaoEvento_WinnerFromScore(casa As Integer, fora As Integer, esperado As EmitirBolaoEvento.ENVencedor)
        ' A higher home score gives Casa, a tie Empate and a higher away score Fora.
        Assert.Equal(esperado, New EmitirBolaoEvento With {.PlacarCasa = casa, .PlacarFora = fora}.Vencedor)
    End Sub

    <Theory>
    <InlineData(12, 7, "Aposta 12")>
    <InlineData(0, 7, "Voucher 7")>
    <InlineData(0, 0, "")>
    Public Sub PrestacaoContasDetalhe_DocumentoPrefersAposta(aposta As Long, voucher As Long, esperado As String)
        ' A nonzero ApostaId wins even when a voucher is set; with both at zero the text is empty.
        Assert.Equal(esperado, New PrestacaoContasDetalhe With {.ApostaId = aposta, .VoucherId = voucher}.Documento)
    End Sub

    <Fact>
    Public Sub StatusNames_MaskedShowsProcessada()
        Assert.Equal("Premiada", Aposta.GetStatusNome(Aposta.ENStatus.Premiada))
        ' The masked name folds Premiada and Apurada into Processada.
        Assert.Equal("Processada", Aposta.GetStatusMascaradoNome(Aposta.ENStatus.Premiada))
        Assert.Equal("Processada", Aposta.GetStatusMascaradoNome(Aposta.ENStatus.Apurada))
        Assert.Equal("Proc.Parcial", Aposta.GetStatusMascaradoNome(Aposta.ENStatus.ProcessamentoParcial))
    End Sub

    <Fact>
    Public Sub TipoAposta_EveryTypeNamedOnceAndBaseExtracaoIsSubset()
        Dim tipos = TipoAposta.Load()
        ' Load must yield as many distinct types as the enum has values, and each sigla is the
        ' enum name. LoadBaseExtracao must be a subset of Load. An undefined value gives its
        ' number followed by "??".
        Assert.Equal([Enum].GetValues(GetType(TipoAposta.ENTipo)).Length, tipos.Distinct().Count())
        For Each t In tipos
            Assert.Equal(t.ToString(), TipoAposta.GetSigla(t))
            Assert.DoesNotContain("?", TipoAposta.GetNome(t))
        Next
        Assert.Subset(tipos.ToHashSet(), TipoAposta.LoadBaseExtracao().ToHashSet())
        Assert.Equal("99??", TipoAposta.GetSigla(CType(99, TipoAposta.ENTipo)))
    End Sub

    <Fact>
    Public Sub ClubesTimeCerto_LeaguesCoverEachClubOnce()
        ' Clubs are 01 to 50 in order, each covering one dezena. The sorted coverage of 81 to 83
        ' equals the club list, so those entries split the clubs without overlap. 84 to 87
        ' together cover what 83 covers.
        Dim lista = Extracao.GetClubesTipoCerto(New Date(2024, 1, 1))
        Dim clubes = lista.Where(Function(c) c.TipoDezena = ClubeTimeCerto.ENTipoDezena.Clube).ToList()
        Assert.Equal(lista.Count, lista.Select(Function(c) c.Dezena).Distinct().Count())
        Assert.Equal(Enumerable.Range(1, 50).Select(Function(i) i.ToString("00")), clubes.Select(Function(c) c.Dezena))
        Assert.All(clubes, Sub(c) Assert.Equal(1, c.GetQtDezenasCobertas()))
        Dim cobertas = Function(ds As String()) lista.Where(Function(c) ds.Contains(c.Dezena)).SelectMany(Function(c) c.GetDezenasCobertasList()).OrderBy(Function(x) x).ToList()
        Assert.Equal(clubes.Select(Function(c) c.Dezena), cobertas({"81", "82", "83"}))
        Assert.Equal(cobertas({"83"}), cobertas({"84", "85", "86", "87"}))
        Assert.Equal("ESPANHA (45-46-47)", lista.First(Function(c) c.Dezena = "85").GetLabel())
    End Sub

    <Theory>
    <InlineData("|ERR|falha", "ERR", "falha")>
    <InlineData("||falha", "", "falha")>
    <InlineData("|falha", "", "|falha")>
    <InlineData("ok", "", "ok")>
    Public Sub GMsg_SplitsTypePrefix(texto As String, tipo As String, msg As String)
        ' A type is read only between two leading bars. With a single leading bar the whole text
        ' stays as the message.
        Dim g = GMsg.create(texto)
        Assert.Equal(tipo, g.Tipo)
        Assert.Equal(msg, g.Msg)
    End Sub

    <Fact>
    Public Sub PrizeTiers_PrizeIsMaxStakeTimesFactorInEitherOrder()
        ' Prize is FtPremio times VlApostaMaxima whatever order the initializer uses: 250, 1000,
        ' 3000. Zeroing FtPremio afterwards gives 0, so it is worked out on read.
        Dim a As New FaixaLotinhaZenvivik With {.FtPremio = 100, .VlApostaMaxima = 2.5D}
        Dim b As New FaixaQuinaSorte With {.VlApostaMaxima = 50, .FtPremio = 20}
        Dim c As New FaixaSenaSorte With {.FtPremio = 300, .VlApostaMaxima = 10}
        Assert.Equal(250D, a.VlPremio)
        Assert.Equal(1000D, b.VlPremio)
        Assert.Equal(3000D, c.VlPremio)
        c.FtPremio = 0
        Assert.Equal(0D, c.VlPremio)
    End Sub

    ''' <summary>
    ''' Ids 5 and 11 share one rule set. Id 7 is not a bolão, and every edit flag is False for it.
    ''' </summary>
    <Theory>
    <InlineData(4, True, True, True, False, True, True, False)>
    <InlineData(5, True, False, False, True, False, False, True)>
    <InlineData(11, True, False, False, True, False, False, True)>
    <InlineData(12, True, False, True, False, True, True, True)>
    <InlineData(7, False, False, False, False, False, False, False)>
    Public Sub Regulamento_BolaoRulesByType(id As Integer, bolao As Boolean, fator As Boolean, garantido As Boolean, fixo As Boolean, rateio As Boolean, percentual As Boolean, valor As Boolean)
        Assert.Equal(bolao, Regulamento.IsBolao(id))
        Assert.Equal(fator, Regulamento.BolaoEditaFatorEvento(id))
        Assert.Equal(garantido, Regulamento.BolaoEditaGarantido(id))
        Assert.Equal(fixo, Regulamento.BolaoEFixo(id))
        Assert.Equal(rateio, Regulamento.BolaoEditaRateioAcumulado(id))
        Assert.Equal(percentual, Regulamento.BolaoEditaPercentualPremio(id))
        Assert.Equal(valor, Regulamento.BolaoEditaValorPremio(id))
    End Sub

End Class
