Imports Mz = BelroVan.Pcl.Dto.ModalidadeZoo.ENModalidadeZoo

Public Class ModalidadeZooTests

    ''' <summary>
    ''' Four dezenas map to each group: 01 to 04 fall in group 01, 05 opens group 02, and 00 closes
    ''' the last group, 25.
    ''' </summary>
    <Theory>
    <InlineData("04", "01")>
    <InlineData("05", "02")>
    <InlineData("00", "25")>
    Public Sub GetGrupoFromDezena_FourDezenasPerGroup(dezena As String, grupo As String)
        Assert.Equal(grupo, ModalidadeZoo.GetGrupoFromDezena(dezena))
        ' Checks the inverse as well: the dezena must appear in the list of the group it mapped
        ' to.
        Assert.Contains(dezena, ModalidadeZoo.GetDezenasFromGrupo(grupo))
    End Sub

    <Fact>
    Public Sub GetGrupoFromDezena_RejectsOutOfRange()
        ' A three-digit value is out of range; any exception type passes, so which kind is thrown
        ' is not fixed.
        Assert.ThrowsAny(Of Exception)(Function() ModalidadeZoo.GetGrupoFromDezena("100"))
    End Sub

    <Theory>
    <InlineData("11", "41,42,43,44")>
    <InlineData("25", "97,98,99,00")>
    Public Sub GetDezenasFromGrupo_ListsTheGroupsDezenas(grupo As String, dezenas As String)
        Assert.Equal(dezenas.Split(","c), ModalidadeZoo.GetDezenasFromGrupo(grupo))
    End Sub

    <Theory>
    <InlineData("42", "Cavalo")>
    <InlineData("00", "Vaca")>
    Public Sub GetNomeGrupoFromDezena_NamesTheAnimal(dezena As String, nome As String)
        Assert.Equal(nome, ModalidadeZoo.GetNomeGrupoFromDezena(dezena))
    End Sub

    ''' <summary>
    ''' M lists each draw and DG keeps the whole string as one entry. DGC and TGC turn "aos" into
    ''' adjacent pairs or triples, and "AOC" or "aoc4" into every pair of 1 to 5 or every triple of
    ''' 1 to 4 (ten and four entries). A plain digit list pairs only those draws, and DDZC with no
    ''' draws gives an empty list.
    ''' </summary>
    <Theory>
    <InlineData(Mz.M, "135", "1|3|5")>
    <InlineData(Mz.DG, "", "12345")>
    <InlineData(Mz.DGC, "aos", "1-2|2-3|3-4|4-5")>
    <InlineData(Mz.DGC, "AOC", "1-2|1-3|1-4|1-5|2-3|2-4|2-5|3-4|3-5|4-5")>
    <InlineData(Mz.DGC, "135", "1-3|1-5|3-5")>
    <InlineData(Mz.TGC, "aos", "1-2-3|2-3-4|3-4-5")>
    <InlineData(Mz.TGC, "aoc4", "1-2-3|1-2-4|1-3-4|2-3-4")>
    <InlineData(Mz.P, "", "1-2-3-4-5")>
    <InlineData(Mz.DDZC, "", "")>
    Public Sub GetCorridasLista_ExpandsDraws(modo As Mz, corridas As String, esperado As String)
        Assert.Equal(esperado, String.Join("|", ModalidadeZoo.GetCorridasLista(modo, corridas)))
    End Sub

    ''' <summary>
    ''' |N1N2| yields the plain and + forms, |N2| only +, |N12N| only M, and |NTTN| all three. |VV|
    ''' adds the reversed pair joined by a hyphen. DG, TG and DDZC sort inside each entry, MC, MCD,
    ''' MD and CD append trailing digits, and an empty selection gives an empty list.
    ''' </summary>
    <Theory>
    <InlineData(Mz.M, "1234|5678", "", "1234|5678")>
    <InlineData(Mz.C, "123", "|N1N2|", "123|123+")>
    <InlineData(Mz.C, "123", "|N2|", "123+")>
    <InlineData(Mz.C, "123", "|N12N|", "123M")>
    <InlineData(Mz.G, "05", "|NTTN|", "05|05+|05M")>
    <InlineData(Mz.G, "05", "|N1|", "05")>
    <InlineData(Mz.DG, "05,01,12", "", "01,05|05,12|01,12")>
    <InlineData(Mz.TG, "03,02,01", "|N2|", "01,02,03+")>
    <InlineData(Mz.MC, "1234", "", "1234|234")>
    <InlineData(Mz.MCD, "1234", "", "1234|234|34")>
    <InlineData(Mz.MD, "1234", "", "1234|34")>
    <InlineData(Mz.CD, "123", "", "123|23")>
    <InlineData(Mz.P, "01,02", "|VV|", "01,02|02-01")>
    <InlineData(Mz.P, "01,02", "|NTTN||VV|", "01,02|02-01|01,02M|02-01M|01,02+|02-01+")>
    <InlineData(Mz.DDZC, "10,09", "|N2|", "09,10")>
    <InlineData(Mz.DZDZ, "12", "", "12|21")>
    <InlineData(Mz.M, "", "", "")>
    Public Sub GetSelecaoLista_ExpandsTheBetLine(modo As Mz, selecao As String, complemento As String, esperado As String)
        Assert.Equal(esperado, String.Join("|", ModalidadeZoo.GetSelecaoLista(modo, selecao, complemento)))
    End Sub

    ''' <summary>
    ''' The second assert rejects duplicates: 1234 gives 24, which is 4!, 1213 gives 12 because its
    ''' two 1s halve the distinct orderings, and MMCC's 48 is the MM and CC counts added.
    ''' </summary>
    <Theory>
    <InlineData(Mz.MM, "1234", 24)>
    <InlineData(Mz.MM, "1213", 12)>
    <InlineData(Mz.CC, "1234", 24)>
    <InlineData(Mz.MMCC, "1234", 48)>
    <InlineData(Mz.TDZC, "01,02,03,04,05", 10)>
    <InlineData(Mz.QUAG, "01,02,03,04,05,06", 15)>
    <InlineData(Mz.QUIG, "01,02,03,04,05,06,07", 21)>
    Public Sub GetSelecaoLista_CountsCombinations(modo As Mz, selecao As String, quantidade As Integer)
        Dim lista = ModalidadeZoo.GetSelecaoLista(modo, selecao, "")
        Assert.Equal(quantidade, lista.Count)
        Assert.Equal(quantidade, lista.Distinct().Count())
    End Sub

    ''' <summary>
    ''' Draw 0 reads as 10, a consecutive run becomes "1a5" or "9a10", a gapped list joins with "e",
    ''' an "aoc" string passes through unchanged, and DDZ and TG show block names.
    ''' </summary>
    <Theory>
    <InlineData(Mz.M, "0", "10")>
    <InlineData(Mz.M, "12345", "1a5")>
    <InlineData(Mz.M, "90", "9a10")>
    <InlineData(Mz.M, "135", "1e3e5")>
    <InlineData(Mz.M, "aoc7", "aoc7")>
    <InlineData(Mz.DDZ, "67", "B2")>
    <InlineData(Mz.TG, "1234567", "B1eB2")>
    Public Sub GetCorridasLabel_ShowsRangesBlocksOrLists(modo As Mz, corridas As String, esperado As String)
        Assert.Equal(esperado, ModalidadeZoo.GetCorridasLabel(modo, corridas))
    End Sub

    ''' <summary>
    ''' Group modes put position tags into words, with |VV| appended; M shows the bare tag N2.
    ''' </summary>
    <Theory>
    <InlineData(Mz.DG, "|N12N||VV|", "MEIO VV")>
    <InlineData(Mz.G, "|N2|", "ESQ")>
    <InlineData(Mz.M, "|N2|", "N2")>
    Public Sub GetComplementoLabel_NamesPositionsForGroupModes(modo As Mz, complemento As String, esperado As String)
        Assert.Equal(esperado, ModalidadeZoo.GetComplementoLabel(modo, complemento))
    End Sub

    <Fact>
    Public Sub Selecao_StringRoundTripDropsEmptyItems()
        ' Empty items are dropped, leaving three numbers, and serialising puts commas within a
        ' group and bars between groups.
        Dim sel = ModalidadeZoo.GetString2Selecao("01,,02||03")
        Assert.Equal(3, sel.Count)
        Assert.Equal("01,02|03", ModalidadeZoo.GetSelecao2String(sel))
    End Sub

    <Theory>
    <InlineData(Mz.M, 9, True, "0003|0001-0002")>
    <InlineData(Mz.M, 9, False, "0001-0002|0003")>
    <InlineData(Mz.L, 9, True, "0001-0002|0003")>
    Public Sub GetSelecao2View_PacksItemsIntoLines(modo As Mz, largura As Integer, reverso As Boolean, esperado As String)
        ' At width 9 the first line holds "0001-0002", exactly nine characters, so 0003 moves to a
        ' second line. Reverso puts that line first for M but not for L. The last assert expects
        ' cotado 0002 to carry "Cc".
        Dim cotados As New List(Of CotadoZoo) From {New CotadoZoo With {.Numero = "0002", .Fator = 2}}
        Dim r = ModalidadeZoo.GetSelecao2View("0001,0002,0003", modo, largura, reverso, "|", Nothing)
        Assert.Equal(esperado, r)
        Assert.Contains("0002Cc", ModalidadeZoo.GetSelecao2View("0001,0002", Mz.M, 50, False, "|", cotados))
    End Sub

    ''' <summary>
    ''' The base tables get distinct limits, so the asserts show which one each combined mode reads.
    ''' </summary>
    <Fact>
    Public Sub GetValorMinimoEMaximo_CombinedModesUseBaseTable()
        Dim tab = TabelaZoo.CriarTabelaZoo()
        tab.FaixaM.VlApostaMinima = 1D : tab.FaixaM.VlApostaMaxima = 100D
        tab.FaixaC.VlApostaMinima = 2D : tab.FaixaC.VlApostaMaxima = 200D
        tab.FaixaDZ.VlApostaMinima = 3D : tab.FaixaDZ.VlApostaMaxima = 300D
        For Each modo In {Mz.M, Mz.MM, Mz.SM, Mz.MC, Mz.MMCC, Mz.MCD, Mz.MD}
            Assert.Equal(1D, ModalidadeZoo.GetValorMinimo(modo, tab))
            Assert.Equal(100D, ModalidadeZoo.GetValorMaximo(modo, tab))
        Next
        For Each modo In {Mz.C, Mz.CC, Mz.CD}
            Assert.Equal(2D, ModalidadeZoo.GetValorMinimo(modo, tab))
            Assert.Equal(200D, ModalidadeZoo.GetValorMaximo(modo, tab))
        Next
        Assert.Equal(3D, ModalidadeZoo.GetValorMinimo(Mz.DZDZ, tab))
        Assert.Equal(300D, ModalidadeZoo.GetValorMaximo(Mz.DZDZ, tab))
    End Sub

    <Fact>
    Public Sub EveryMode_HasNameSiglaOrderAndTableRange()
        Dim tab = TabelaZoo.CriarTabelaZoo()
        ' Each enum value needs a name and sigla without "?", a two-digit order and a range.
        ' Orders and siglas must be unique.
        Dim modos = [Enum].GetValues(GetType(Mz)).Cast(Of Mz)().ToList()
        For Each modo In modos
            Assert.DoesNotContain("?", ModalidadeZoo.GetNome(modo))
            Assert.DoesNotContain("?", ModalidadeZoo.GetSigla(modo))
            Assert.Matches("^\d\d$", ModalidadeZoo.GetOrdem(modo))
            Assert.NotNull(tab.GetFaixa(modo))
        Next
        Assert.Equal(modos.Count, modos.Select(Function(x) ModalidadeZoo.GetOrdem(x)).Distinct().Count())
        Assert.Equal(modos.Count, modos.Select(Function(x) ModalidadeZoo.GetSigla(x)).Distinct().Count())
        ' GetFaixa must return the same instance that the matching property exposes.
        Assert.Equal(modos.Count, tab.GetFaixas().Count)
        Assert.Same(tab.FaixaMC, tab.GetFaixa(Mz.MC))
        Assert.Same(tab.FaixaQUIG, tab.GetFaixa(Mz.QUIG))
    End Sub

    <Theory>
    <InlineData("0.5", " a 0.50")>
    <InlineData("0.125", " a 0.1250")>
    Public Sub GetFracaoLabel_DropsTrailingZeroDecimals(valor As String, esperado As String)
        ' Forcing the invariant culture makes the expected text use a dot. Finally restores the
        ' culture because it is shared by the thread. 0.5 shows two decimals and 0.125 shows four.
        Dim antes = Globalization.CultureInfo.CurrentCulture
        Try
            Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            Assert.Equal(esperado, ModalidadeZoo.GetFracaoLabel(Decimal.Parse(valor, Globalization.CultureInfo.InvariantCulture)))
        Finally
            Globalization.CultureInfo.CurrentCulture = antes
        End Try
    End Sub

End Class
