' Describes one betting mode of the game and turns its selection and race-position strings into
' labels, lists and limits. An instance holds one mode's row, and the parameterized constructor
' fills it from the shared lookups keyed by ENModalidadeZoo. Every other member is shared and
' stateless. A selection string holds '|'-separated groups of ','-separated entries:
' GetString2Selecao parses it, GetSelecao2View lays it out as text lines, GetSelecao2String
' rebuilds it, and GetSelecaoLista expands it into individual entries per mode. Corridas strings
' are digit strings, one digit per position with 0 standing for 10, which GetCorridasLista splits
' into singles, pairs or triples and GetCorridasLabel shows as ranges. Minimum and maximum stakes
' are read from the matching band of a TabelaZoo, and dezenas map onto the 25 four-dezena groups.
Option Compare Text
Imports Newtonsoft.Json
''' <summary>
''' Instance properties are plain data with string defaults of "", so reading Nome, Sigla,
''' Observacao or Ordem on a freshly built object gives an empty string rather than Nothing.
''' </summary>
Public Class ModalidadeZoo
    ''' <summary>
    ''' Holds the integer value of the mode's enum member, so building from ENModalidadeZoo.QUAG
    ''' stores 27. A parameterless instance keeps 0, which matches no enum member.
    ''' </summary>
    Public Property ModalidadeZooId As Integer
    Public Property Nome As String = ""
    Public Property Sigla As String = ""
    ''' <summary>
    ''' False by default. Only the parameterized constructor turns it on.
    ''' </summary>
    Public Property Ativo As Boolean = False
    ''' <summary>
    ''' Neither constructor sets it, so it starts at DateTime.MinValue until assigned.
    ''' </summary>
    Public Property Alteracao As DateTime
    ''' <summary>
    ''' Not initialized here, so it stays Nothing unless set from outside.
    ''' </summary>
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    ''' <summary>
    ''' A two-digit string from GetOrdem, so that text sorting matches the intended display order:
    ''' "09" sorts before "10", whereas "9" would sort after it.
    ''' </summary>
    Public Property Ordem As String = ""

    ''' <summary>
    ''' Leaves the Id at 0 and the text properties at their "" defaults, with Ativo False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds a complete, active row for one mode by asking the shared lookups for its name,
    ''' abbreviation and sort key. Observacao, Alteracao and TStamp keep their defaults.
    ''' </summary>
    Public Sub New(m As ENModalidadeZoo)
        MyBase.New()
        ' Enum-to-Integer is a widening conversion, so the Id is exactly the enum value, for
        ' example DGC becomes 17.
        ModalidadeZooId = m
        Nome = GetNome(m)
        Sigla = GetSigla(m)
        Ativo = True
        Ordem = GetOrdem(m)
    End Sub

    ''' <summary>
    ''' Returns False only for MM, CC, MMCC and DZDZ, the modes GetSelecaoLista expands with
    ''' MakePermutations. Every other mode, including unlisted ones, returns True.
    ''' </summary>
    Public Shared Function DetalhaFracao(t As ENModalidadeZoo) As Boolean
        Select Case t
            Case ENModalidadeZoo.MM, ENModalidadeZoo.MMCC
                Return False
            Case ENModalidadeZoo.CC
                Return False
            Case ENModalidadeZoo.DZDZ
                Return False
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Returns the Portuguese display name. Each of the 28 enum members has a case, so the "???"
    ''' fallback appears only for an integer cast to the enum outside 1..28, for example 99 gives
    ''' "99???".
    ''' </summary>
    Public Shared Function GetNome(t As ENModalidadeZoo) As String
        Select Case t
            Case ENModalidadeZoo.M
                Return "Milhar"
            Case ENModalidadeZoo.MM
                Return "Milhar Combinado"
            Case ENModalidadeZoo.SM
                Return "Super Milhar"
            Case ENModalidadeZoo.C
                Return "Centena"
            Case ENModalidadeZoo.CC
                Return "Centena Combinada"
            Case ENModalidadeZoo.MC
                Return "Milhar Centena"
            Case ENModalidadeZoo.MMCC
                Return "Milhar e Centena Combinada"
            Case ENModalidadeZoo.U
                Return "Unidade"
            Case ENModalidadeZoo.G
                Return "Grupo"
            Case ENModalidadeZoo.DG
                Return "Duque de Grupo"
            Case ENModalidadeZoo.DGC
                Return "Duque de Grupo Colocado"
            Case ENModalidadeZoo.TG
                Return "Terno de Grupo"
            Case ENModalidadeZoo.TGC
                Return "Terno de Grupo Colocado"
            Case ENModalidadeZoo.P
                Return "Passe"
            Case ENModalidadeZoo.DZ
                Return "Dezena"
            Case ENModalidadeZoo.DDZ
                Return "Duque de Dezena"
            Case ENModalidadeZoo.TDZ
                Return "Terno de Dezena"
            Case ENModalidadeZoo.L
                Return "Loto"
            Case ENModalidadeZoo.MCD
                Return "Milhar Centena Dezena"
            Case ENModalidadeZoo.GC
                Return "Grupo Combinado"
            Case ENModalidadeZoo.MP
                Return "Mihar Pop"
            Case ENModalidadeZoo.DZDZ
                Return "Dezena Combinada"
            Case ENModalidadeZoo.DDZC
                Return "Duque de Dezena Combinada"
            Case ENModalidadeZoo.MD
                Return "Milhar Dezena"
            Case ENModalidadeZoo.CD
                Return "Centena Dezena"
            Case ENModalidadeZoo.TDZC
                Return "Terno de Dezena Combinada"
            Case ENModalidadeZoo.QUAG
                Return "Quadra de Grupo"
            Case ENModalidadeZoo.QUIG
                Return "Quina de Grupo"
            Case Else
                Return t.ToString & "???"
        End Select
    End Function

    ''' <summary>
    ''' Gives the display sort key "01".."28", one per member, in an order that differs from the
    ''' enum values: MCD (19) is placed at "07" right after MC, and GC (20) at "13" between DGC and
    ''' TG. Unlike GetNome and GetSigla, an unknown value returns its bare number with no "???".
    ''' </summary>
    Public Shared Function GetOrdem(t As ENModalidadeZoo) As String
        Select Case t
            Case ENModalidadeZoo.M
                Return "01"
            Case ENModalidadeZoo.MM
                Return "02"
            Case ENModalidadeZoo.SM
                Return "03"
            Case ENModalidadeZoo.C
                Return "04"
            Case ENModalidadeZoo.CC
                Return "05"
            Case ENModalidadeZoo.MC
                Return "06"
            Case ENModalidadeZoo.MCD
                Return "07"
            Case ENModalidadeZoo.MMCC
                Return "08"
            Case ENModalidadeZoo.U
                Return "09"
            Case ENModalidadeZoo.G
                Return "10"

            Case ENModalidadeZoo.DG
                Return "11"
            Case ENModalidadeZoo.DGC
                Return "12"
            Case ENModalidadeZoo.GC
                Return "13"
            Case ENModalidadeZoo.TG
                Return "14"
            Case ENModalidadeZoo.TGC
                Return "15"
            Case ENModalidadeZoo.P
                Return "16"

            Case ENModalidadeZoo.DZ
                Return "17"
            Case ENModalidadeZoo.DDZ
                Return "18"
            Case ENModalidadeZoo.TDZ
                Return "19"
            Case ENModalidadeZoo.L
                Return "20"

            Case ENModalidadeZoo.MP
                Return "21"


            Case ENModalidadeZoo.DZDZ
                Return "22"
            Case ENModalidadeZoo.DDZC
                Return "23"
            Case ENModalidadeZoo.MD
                Return "24"
            Case ENModalidadeZoo.CD
                Return "25"
            Case ENModalidadeZoo.TDZC
                Return "26"
            Case ENModalidadeZoo.QUAG
                Return "27"
            Case ENModalidadeZoo.QUIG
                Return "28"
            Case Else
                Return t.ToString
        End Select
    End Function

    ''' <summary>
    ''' For every member the result equals the member name itself (CC gives "CC"), so it matches
    ''' t.ToString. Only values outside the enum get the "???" suffix.
    ''' </summary>
    Public Shared Function GetSigla(t As ENModalidadeZoo) As String
        Select Case t
            Case ENModalidadeZoo.M
                Return "M"
            Case ENModalidadeZoo.MM
                Return "MM"
            Case ENModalidadeZoo.SM
                Return "SM"
            Case ENModalidadeZoo.C
                Return "C"
            Case ENModalidadeZoo.CC
                Return "CC"
            Case ENModalidadeZoo.MC
                Return "MC"
            Case ENModalidadeZoo.MMCC
                Return "MMCC"
            Case ENModalidadeZoo.U
                Return "U"
            Case ENModalidadeZoo.G
                Return "G"
            Case ENModalidadeZoo.DG
                Return "DG"
            Case ENModalidadeZoo.DGC
                Return "DGC"
            Case ENModalidadeZoo.TG
                Return "TG"
            Case ENModalidadeZoo.TGC
                Return "TGC"
            Case ENModalidadeZoo.P
                Return "P"
            Case ENModalidadeZoo.DZ
                Return "DZ"
            Case ENModalidadeZoo.DDZ
                Return "DDZ"
            Case ENModalidadeZoo.TDZ
                Return "TDZ"
            Case ENModalidadeZoo.L
                Return "L"
            Case ENModalidadeZoo.MCD
                Return "MCD"
            Case ENModalidadeZoo.GC
                Return "GC"

            Case ENModalidadeZoo.MP
                Return "MP"
            Case ENModalidadeZoo.DZDZ
                Return "DZDZ"
            Case ENModalidadeZoo.DDZC
                Return "DDZC"
            Case ENModalidadeZoo.MD
                Return "MD"
            Case ENModalidadeZoo.CD
                Return "CD"
            Case ENModalidadeZoo.TDZC
                Return "TDZC"
            Case ENModalidadeZoo.QUAG
                Return "QUAG"
            Case ENModalidadeZoo.QUIG
                Return "QUIG"
            Case Else
                Return t.ToString & "???"
        End Select
    End Function
    ''' <summary>
    ''' Drives the layout in GetSelecao2View. True starts a fresh output line for each selection
    ''' group and never wraps it. False packs entries by width. Twelve modes return True (the duque,
    ''' terno, quadra and quina modes, P and GC), and so does any value outside the enum.
    ''' </summary>
    Public Shared Function GetUmPorLinha(t As ENModalidadeZoo) As Boolean
        Select Case t
            Case ENModalidadeZoo.M
                Return False
            Case ENModalidadeZoo.MM
                Return False
            Case ENModalidadeZoo.SM
                Return False
            Case ENModalidadeZoo.C
                Return False
            Case ENModalidadeZoo.CC
                Return False
            Case ENModalidadeZoo.MC
                Return False
            Case ENModalidadeZoo.MMCC
                Return False
            Case ENModalidadeZoo.U
                Return False
            Case ENModalidadeZoo.G
                Return False

            Case ENModalidadeZoo.DG
                Return True
            Case ENModalidadeZoo.DGC
                Return True
            Case ENModalidadeZoo.TG
                Return True
            Case ENModalidadeZoo.TGC
                Return True
            Case ENModalidadeZoo.P
                Return True

            Case ENModalidadeZoo.DZ
                Return False
            Case ENModalidadeZoo.DDZ
                Return True
            Case ENModalidadeZoo.TDZ
                Return True
            Case ENModalidadeZoo.L
                Return False

            Case ENModalidadeZoo.MCD
                Return False
            Case ENModalidadeZoo.GC
                Return True


            Case ENModalidadeZoo.MP
                Return False
            Case ENModalidadeZoo.DZDZ
                Return False
            Case ENModalidadeZoo.DDZC
                Return True
            Case ENModalidadeZoo.MD
                Return False
            Case ENModalidadeZoo.CD
                Return False
            Case ENModalidadeZoo.TDZC
                Return True
            Case ENModalidadeZoo.QUAG
                Return True
            Case ENModalidadeZoo.QUIG
                Return True
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Heading for the sub-selection. The eight group modes listed get "Grupos" and everything else
    ''' gets "Números". P is absent here although EGrupo counts it as a group mode, so P shows
    ''' "Números".
    ''' </summary>
    Public Shared Function GetLabelSubselecao(t As ENModalidadeZoo) As String
        Select Case t
            Case ENModalidadeZoo.G, ENModalidadeZoo.DG, ENModalidadeZoo.DGC, ENModalidadeZoo.TG, ENModalidadeZoo.TGC, ENModalidadeZoo.GC, ENModalidadeZoo.QUAG, ENModalidadeZoo.QUIG
                Return "Grupos"
            Case Else
                Return "Números"
        End Select
    End Function

    ''' <summary>
    ''' True for the nine modes whose entries are animal groups rather than digit strings. This set
    ''' includes P, unlike GetLabelSubselecao.
    ''' </summary>
    Public Shared Function EGrupo(m As ENModalidadeZoo) As Boolean
        Select Case m
            Case ENModalidadeZoo.G
                Return True
            Case ENModalidadeZoo.DG
                Return True
            Case ENModalidadeZoo.DGC
                Return True
            Case ENModalidadeZoo.TG
                Return True
            Case ENModalidadeZoo.TGC
                Return True
            Case ENModalidadeZoo.P
                Return True
            Case ENModalidadeZoo.GC
                Return True
            Case ENModalidadeZoo.QUAG
                Return True
            Case ENModalidadeZoo.QUIG
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Formats with four decimals and looks at the last two characters. When these are "00", two
    ''' decimals are enough: 2.5 gives "2.5000", so " a 2.50". Otherwise all four are kept: 0.125
    ''' gives "0.1250", so " a 0.1250". Separators follow the current culture, but the last two
    ''' characters are digits either way.
    ''' </summary>
    Public Shared Function GetFracaoLabel(vlfra As Decimal) As String
        Select Case vlfra.ToString("#,##0.0000").Substring(vlfra.ToString("#,##0.0000").Length - 2, 2)
            Case "00"
                Return " a " & vlfra.ToString("#,##0.00")
            Case Else
                Return " a " & vlfra.ToString("#,##0.0000")
        End Select
    End Function
    ''' <summary>
    ''' Position 0 is shown as 10. Any other text passes through unchanged, for example "3" stays
    ''' "3".
    ''' </summary>
    Public Shared Function GetCorridaLabel(c As String) As String
        Return Iif(c = "0", "10", c)
    End Function
    ''' <summary>
    ''' Turns a corridas digit string into a readable label. Empty input gives "", a single digit is
    ''' shown directly, and "AOC"/"AOS" forms are returned untouched. The duque, terno, quadra and
    ''' quina modes defer to their TabelaZooFaixa tables. Any other input is written as a range
    ''' "first a last" when the positions run consecutively upward, or joined with "e" otherwise. A
    ''' Nothing argument fails at the Length check.
    ''' </summary>
    Public Shared Function GetCorridasLabel(m As ENModalidadeZoo, corridas As String) As String
        If corridas.Length = 0 Then
            Return ""
        End If
        ' A single position only needs the 0-to-10 swap, for example "0" gives "10".
        If corridas.Length = 1 Then Return corridas.Replace("0", "10")
        ' StartsWith here is not governed by Option Compare Text, so ToUpper makes "aoc5" and
        ' "AOC5" match alike.
        If (corridas.ToUpper.StartsWith("AOC")) Then Return corridas
        If (corridas.ToUpper.StartsWith("AOS")) Then Return corridas

        ' DG, TG, QUAG and QUIG reuse the DDZ table's block label. P, DZ, MD and CD have empty
        ' cases and fall through to the generic range logic below, as does any mode not listed.
        Select Case m
            Case ENModalidadeZoo.DDZ
                Return TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas)
            Case ENModalidadeZoo.TDZ
                Return TabelaZooFaixaTDZ.GetCorridasBlocoLabel(corridas)
            Case ENModalidadeZoo.DDZC
                Return TabelaZooFaixaDDZC.GetCorridasBlocoLabel(corridas)
            Case ENModalidadeZoo.TDZC
                Return TabelaZooFaixaTDZC.GetCorridasBlocoLabel(corridas)

            Case ENModalidadeZoo.DG
                Return TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas)

            Case ENModalidadeZoo.TG
                Return TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas)

            Case ENModalidadeZoo.QUAG
                Return TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas)
            Case ENModalidadeZoo.QUIG
                Return TabelaZooFaixaDDZ.GetCorridasBlocoLabel(corridas)

            Case ENModalidadeZoo.P
                'não faz nada
            Case ENModalidadeZoo.DZ
                'não faz nada
            Case ENModalidadeZoo.MD
                'não faz nada
            Case ENModalidadeZoo.CD
                'não faz nada
        End Select

        ' Each character becomes one integer. The string "10" produced for a 0 is converted
        ' implicitly to Integer, so a non-digit character would raise a cast error here.
        Dim corridasint As New List(Of Integer)
        For i = 0 To corridas.Length - 1
            corridasint.Add(corridas.Substring(i, 1).Replace("0", "10"))
        Next i

        Dim bloco As Boolean = True
        ' The block test requires each position to be exactly one more than the previous one, so
        ' "321" or "135" are not blocks, while "890" (8, 9, 10) is.
        For i = 1 To corridas.Length - 1
            If (corridasint(i) <> corridasint(i - 1) + 1) Then
                bloco = False
                Exit For
            End If
        Next
        If (bloco) Then
            ' For example "123" gives "1a3" and "890" gives "8a10".
            Return corridasint.First.ToString & "a" & corridasint.Last.ToString
        End If
        Dim s As String = ""
        ' Non-consecutive positions are joined with "e": "135" gives "1e3e5" and "209" gives
        ' "2e10e9".
        For Each c In corridasint
            s = s & Iif(s = "", "", "e").ToString & c.ToString
        Next

        Return s
    End Function
    ''' <summary>
    ''' For centena, group and dezena modes, the position tokens become labels: |N2| ESQ, |N1| DIR,
    ''' |N12N| MEIO, |N1N2| DE and |NTTN| DEM. After that, any pipes left become spaces and the
    ''' ends are trimmed.
    ''' </summary>
    Public Shared Function GetComplementoLabel(m As ENModalidadeZoo, complem As String) As String
        '|aa|bb| |cc|dd-ss-cc|qq|rr| |vv|kk|tt|
        Select Case m
            ' Only these modes translate position tokens. For any other mode the tokens remain,
            ' and only their pipes are blanked, so "|N2|" becomes "N2".
            Case ENModalidadeZoo.C, ENModalidadeZoo.P, ENModalidadeZoo.G, ENModalidadeZoo.DG, ENModalidadeZoo.DGC, ENModalidadeZoo.TG, ENModalidadeZoo.TGC, ENModalidadeZoo.DZ, ENModalidadeZoo.DDZ, ENModalidadeZoo.TDZ, ENModalidadeZoo.QUAG, ENModalidadeZoo.QUIG
                ' Each replacement consumes the token's own pipes, so adjacent tokens must each
                ' carry both delimiters: "|N2||N1|" becomes "ESQDIR", but "|N2|N1|" becomes
                ' "ESQN1|" and ends as "ESQN1". The longer tokens cannot be hit by the shorter
                ' ones, because "|N1|" and "|N2|" never occur inside "|N1N2|".
                complem = complem.Replace("|N2|", "ESQ")
                complem = complem.Replace("|N1|", "DIR")
                complem = complem.Replace("|N12N|", "MEIO")
                complem = complem.Replace("|N1N2|", "DE")
                complem = complem.Replace("|NTTN|", "DEM")
        End Select
        ' Untranslated markers survive as words: for mode C, "|N2||VV|" becomes "ESQ|VV|" and then
        ' "ESQ VV".
        Return complem.Replace("|", " ").Trim
    End Function
    ''' <summary>
    ''' Parses the stored selection format with no filtering: "1,2|3" gives [["1","2"],["3"]], and
    ''' an empty string gives one group holding one empty entry. Empty entries are kept, and the
    ''' view and string builders skip them later.
    ''' </summary>
    Public Shared Function GetString2Selecao(str As String) As List(Of List(Of String))
        Dim lista As New List(Of List(Of String))
        For Each nivel1 In str.Split("|".ToCharArray)
            lista.Add(New List(Of String))
            For Each s In nivel1.Split(",".ToCharArray)
                lista.Last.Add(s)
            Next
        Next
        Return lista
    End Function
    ''' <summary>
    ''' Convenience overload that parses the stored string first and then lays it out.
    ''' </summary>
    Public Shared Function GetSelecao2View(str As String, modalidadezooid As ModalidadeZoo.ENModalidadeZoo, Optional largurachar As Integer = 46, Optional reverso As Boolean = True, Optional newline As String = "", Optional cotados As List(Of CotadoZoo) = Nothing) As String
        Return GetSelecao2View(GetString2Selecao(str), modalidadezooid, largurachar, reverso, newline, cotados)
    End Function
    ''' <summary>
    ''' Lays entries out as text lines joined by "-". In packed modes a line wraps when the next
    ''' entry plus its dash would pass largurachar. An entry found in cotados gets a "Cc" suffix,
    ''' which the width check does not count, so a line can end up to two characters past the limit.
    ''' With reverso the last line comes first. Example with largurachar 10 and entries 1234, 5678,
    ''' 9012: 4+4+1=9 fits, giving "1234-5678"; 9+4+1=14 does not, so "9012" starts a new line;
    ''' reversed output is "9012", newline, "1234-5678".
    ''' </summary>
    Public Shared Function GetSelecao2View(selecoes As List(Of List(Of String)), modalidadezooid As ModalidadeZoo.ENModalidadeZoo, Optional largurachar As Integer = 46, Optional reverso As Boolean = True, Optional newline As String = "", Optional cotados As List(Of CotadoZoo) = Nothing) As String
        Dim lista As New List(Of String)
        Dim umaporlinha As Boolean = ModalidadeZoo.GetUmPorLinha(modalidadezooid)
        ' Mode L is always printed in forward order, whatever reverso the caller passes.
        If modalidadezooid = ENModalidadeZoo.L Then
            reverso = False
        End If
        For Each selecao In selecoes
            ' In one-per-line modes every group opens its own line, even a group whose entries are
            ' all empty, which leaves an empty line.
            If umaporlinha Then lista.Add("")
            For Each s In selecao
                If s.Length > 0 Then
                    If umaporlinha = False Then
                        ' A new line is opened for the first entry, after an empty line, or when
                        ' the length of the line plus the dash and the entry would exceed
                        ' largurachar.
                        If lista.Count = 0 OrElse lista.Last.Length = 0 OrElse lista.Last.Length + s.Length + 1 > largurachar Then
                            lista.Add("")
                        End If
                    End If
                    ' When cotados is Nothing the lookup is skipped and no suffix is added.
                    Dim cc As String = Iif(cotados IsNot Nothing AndAlso cotados.Any(Function(x) x.Numero = s), "Cc", "").ToString
                    lista(lista.Count - 1) = lista(lista.Count - 1) & If(lista(lista.Count - 1).Length = 0, "", "-") & s & cc
                End If
            Next
        Next
        Dim sret As String = ""
        ' An empty newline argument means the platform line break.
        If newline = "" Then newline = Environment.NewLine
        If reverso Then
            For Each s In lista
                ' Prepending each line reverses the order, and a separator is added only once sret
                ' has content.
                sret = s & If(sret = "", "", newline) & sret
            Next
        Else
            For Each s In lista
                sret = sret & If(sret = "", "", newline) & s
            Next
        End If
        Return sret
    End Function
    ''' <summary>
    ''' Rebuilds the stored "a,b|c" format, dropping empty entries and groups that end up empty:
    ''' [["1","","2"],[""],["3"]] gives "1,2|3". The result therefore round-trips through
    ''' GetString2Selecao only when there were no empty entries.
    ''' </summary>
    Public Shared Function GetSelecao2String(selecoes As List(Of List(Of String))) As String
        Dim sret As String = ""
        For Each selecao In selecoes
            Dim s1 As String = ""
            For Each s In selecao
                If s.Length > 0 Then
                    s1 = s1 & If(s1 = "", "", ",") & s
                End If
            Next
            If s1.Length > 0 Then
                sret = sret & If(sret = "", "", "|") & s1
            End If
        Next
        Return sret
    End Function
    ''' <summary>
    ''' Splits corridas according to the mode. Single-position modes get one element per digit
    ''' ("135" gives "1","3","5"). DG, TG, DDZ, TDZ, QUAG and QUIG keep the whole string as one
    ''' element. DGC and TGC expand into pairs and triples. P and L get one dash-joined element.
    ''' DDZC and TDZC keep the string unchanged with no default. All 28 members have a case, so the
    ''' empty list at the end is reached only for values outside the enum.
    ''' </summary>
    Public Shared Function GetCorridasLista(m As ENModalidadeZoo, corridas As String) As List(Of String)
        Select Case m
            Case ENModalidadeZoo.M
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.MM
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.SM
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.C
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.CC
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.MC
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.MMCC
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.U
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.G
                Return GetCorridasCoreh(corridas)

            Case ENModalidadeZoo.DG
                ' An empty or Nothing corridas defaults to the first five positions.
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.DGC
                ' For DGC, "aoc" gives every pair of 1..5 (10 pairs) and "aos" gives only adjacent
                ' pairs (4). "aocN"/"aosN" take the first N positions of "1234567890", so "aoc7"
                ' yields the 21 pairs of 1..7. N above 10 fails in Substring, and a non-numeric N
                ' fails in CInt. Nothing fails at ToLower before the default below is reached, so
                ' only "" gets the default.
                If corridas.ToLower = "aoc" Then
                    Return GetCorridasCoreCompleta2Antes("12345")
                ElseIf corridas.ToLower = "aos" Then
                    Return GetCorridasCoreSequencial2Antes("12345")
                ElseIf corridas.ToLower.StartsWith("aoc") Then
                    Return GetCorridasCoreCompleta2Antes("1234567890".Substring(0, CInt(corridas.Substring(3))))
                ElseIf corridas.ToLower.StartsWith("aos") Then
                    Return GetCorridasCoreSequencial2Antes("1234567890".Substring(0, CInt(corridas.Substring(3))))
                Else
                    If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                    ' The default "12345" yields the 10 pairs "1-2", "1-3" ... "4-5".
                    Return GetCorridasCoreCompleta2Antes(corridas)
                End If
            Case ENModalidadeZoo.TG
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.TGC
                ' Same scheme as DGC but with triples: "aoc" gives the 10 triples of 1..5 and
                ' "aos" gives 3 consecutive ones.
                If corridas.ToLower = "aoc" Then
                    Return GetCorridasCoreCompleta3Antes("12345")
                ElseIf corridas.ToLower = "aos" Then
                    Return GetCorridasCoreSequencial3Antes("12345")
                ElseIf corridas.ToLower.StartsWith("aoc") Then
                    Return GetCorridasCoreCompleta3Antes("1234567890".Substring(0, CInt(corridas.Substring(3))))
                ElseIf corridas.ToLower.StartsWith("aos") Then
                    Return GetCorridasCoreSequencial3Antes("1234567890".Substring(0, CInt(corridas.Substring(3))))
                Else
                    If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                    ' The default "12345" yields C(5,3) = 10 triples.
                    Return GetCorridasCoreCompleta3Antes(corridas)
                End If
            Case ENModalidadeZoo.P
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                ' P and L yield a single element with the positions dash-joined: "12345" gives
                ' "1-2-3-4-5".
                Return GetCorridasCore1ah(corridas)
            Case ENModalidadeZoo.DZ
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.DDZ
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.TDZ
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.L
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return GetCorridasCore1ah(corridas)

            Case ENModalidadeZoo.MCD
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.GC
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.MP
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.DZDZ
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.DDZC
                ' DDZC has no default here, so an empty corridas comes back as a one-element list
                ' holding "".
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.MD
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.CD
                Return GetCorridasCoreh(corridas)
            Case ENModalidadeZoo.TDZC
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.QUAG
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})
            Case ENModalidadeZoo.QUIG
                If String.IsNullOrEmpty(corridas) Then corridas = "12345"
                Return New List(Of String)(New String() {corridas})

        End Select
        ' Reached only for a value with no case above, which gives an empty list.
        Return New List(Of String)
    End Function
    ''' <summary>
    ''' One element per character. An empty string gives an empty list, and Nothing fails at Length.
    ''' </summary>
    Private Shared Function GetCorridasCoreh(c As String) As List(Of String)
        Dim lista As New List(Of String)
        For i = 0 To c.Length - 1
            lista.Add(c.Substring(i, 1))
        Next i
        Return lista
    End Function
    ''' <summary>
    ''' Joins every character with "-" into one string and wraps it in a one-element list. For
    ''' example "123" gives ["1-2-3"], and "" gives [""].
    ''' </summary>
    Private Shared Function GetCorridasCore1ah(corridas As String) As List(Of String)
        Dim str As String = ""
        For i = 0 To corridas.Length - 1
            Dim a As String = corridas.Substring(i, 1)
            If str <> "" Then
                str = str & "-"
            End If
            str = str & a
        Next i
        Return New List(Of String)(New String() {str})
    End Function
    ''' <summary>
    ''' Only neighbouring positions pair up: "12345" gives "1-2", "2-3", "3-4", "4-5". With fewer
    ''' than two characters the list is empty.
    ''' </summary>
    Private Shared Function GetCorridasCoreSequencial2Antes(corridas As String) As List(Of String)
        Dim lista As New List(Of String)
        If corridas.Length < 2 Then Return lista
        For i = 0 To corridas.Length - 2
            lista.Add(corridas.Substring(i, 1) & "-" & corridas.Substring(i + 1, 1).ToString)
        Next
        Return lista
    End Function
    ''' <summary>
    ''' Every unordered pair in string order, n(n-1)/2 of them: "1234" gives "1-2", "1-3", "1-4",
    ''' "2-3", "2-4", "3-4".
    ''' </summary>
    Private Shared Function GetCorridasCoreCompleta2Antes(corridas As String) As List(Of String)
        Dim lista As New List(Of String)
        If corridas.Length < 2 Then Return lista
        For i = 0 To corridas.Length - 1
            For j = i + 1 To corridas.Length - 1
                lista.Add(corridas.Substring(i, 1) & "-" & corridas.Substring(j, 1))
            Next
        Next
        Return lista
    End Function
    ''' <summary>
    ''' Sliding window of three: "12345" gives "1-2-3", "2-3-4", "3-4-5".
    ''' </summary>
    Private Shared Function GetCorridasCoreSequencial3Antes(corridas As String) As List(Of String)
        Dim lista As New List(Of String)
        If corridas.Length < 3 Then Return lista
        For i = 0 To corridas.Length - 3
            lista.Add(corridas.Substring(i, 1) & "-" & corridas.Substring(i + 1, 1).ToString & "-" & corridas.Substring(i + 2, 1).ToString)
        Next
        Return lista
    End Function
    ''' <summary>
    ''' Every combination of three positions in string order, n(n-1)(n-2)/6 of them: "12345" gives
    ''' 10, from "1-2-3" to "3-4-5".
    ''' </summary>
    Private Shared Function GetCorridasCoreCompleta3Antes(corridas As String) As List(Of String)
        Dim lista As New List(Of String)
        If corridas.Length < 3 Then Return lista
        For i = 0 To corridas.Length - 1
            For j = i + 1 To corridas.Length - 1
                For k = j + 1 To corridas.Length - 1
                    lista.Add(corridas.Substring(i, 1) & "-" & corridas.Substring(j, 1) & "-" & corridas.Substring(k, 1))
                Next
            Next
        Next
        Return lista
    End Function
    ''' <summary>
    ''' Expands a stored selection into the individual entries for the mode: permutations for the
    ''' combined modes, sorted pairs to quintets for group and dezena combinations, and trailing
    ''' sub-numbers for MC, MCD, MD and CD. complemento decides extra variants, tested in the fixed
    ''' order |N1N2| (plain plus "+"), |N2| ("+"), |N12N| ("M"), |NTTN| (plain, "+", "M"), else
    ''' plain, so the first token found wins. L has no case, so it yields an empty list, as does any
    ''' value outside the enum.
    ''' </summary>
    Public Shared Function GetSelecaoLista(m As ENModalidadeZoo, selecao As String, complemento As String) As List(Of String)
        Dim lista As New List(Of String)
        ' In VB, a Nothing string compares equal to "", so Nothing also returns an empty list.
        If selecao = "" Then Return lista
        Dim listaitens As New List(Of String)
        ' Empty pieces are kept, so "12||34" passes an empty item on. The substring modes such as
        ' MC then fail on it.
        For Each item As String In selecao.Split("|"c)
            listaitens.Add(item)
        Next
        Select Case m
            Case ENModalidadeZoo.M
                For Each i In listaitens
                    lista.Add(i)
                Next
            Case ENModalidadeZoo.MM
                For Each i In listaitens
                    Dim permutations As List(Of String) = New List(Of String)
                    ' MM: every distinct 4-character arrangement of the item's characters. "1234"
                    ' gives 24 and "1123" gives 12, because duplicates are dropped. Fewer than 4
                    ' characters gives nothing, and 5 characters give 120.
                    MakePermutations(i.ToCharArray, String.Empty, 4, permutations)
                    lista.AddRange(permutations)
                Next

            Case ENModalidadeZoo.SM
                For Each i In listaitens
                    lista.Add(i)
                Next
            Case ENModalidadeZoo.C
                For Each i In listaitens
                    ' complemento is probed with IndexOf, so a Nothing complemento fails here for
                    ' every mode that checks position tokens.
                    If complemento.IndexOf("|N1N2|") >= 0 Then
                        lista.Add(i)        ' milhares com a Centena Dezena,,,,
                        lista.Add(i & "+")  ' milhares com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N2|") >= 0 Then
                        lista.Add(i & "+")  ' milhares com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                        lista.Add(i & "M")  ' milhares com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                        lista.Add(i)        ' milhares com a Centena Dezena unidade de qq jeito ,,,,
                        lista.Add(i & "+")  ' milhares com a Dezena unidade de qq jeito,
                        lista.Add(i & "M")  ' milhares com a Dezena unidade de qq jeito ,,,,,
                    Else
                        lista.Add(i)        ' só as milhares
                    End If
                Next

            Case ENModalidadeZoo.CC
                For Each i In listaitens
                    Dim permutations As List(Of String) = New List(Of String)
                    ' CC: 3-character arrangements taken from the item: "123" gives 6 and "1234"
                    ' gives 4·3·2 = 24.
                    MakePermutations(i.ToCharArray, String.Empty, 3, permutations)
                    lista.AddRange(permutations)
                Next

            Case ENModalidadeZoo.MC
                For Each s In listaitens
                    lista.Add(s)
                    ' Adds the item and its last three characters, so "1234" gives "1234" and
                    ' "234". The item needs at least four characters, or Substring throws.
                    lista.Add(s.Substring(1, 3))
                Next

            Case ENModalidadeZoo.MMCC
                For Each i In listaitens
                    Dim permutationsMM As List(Of String) = New List(Of String)
                    ' Four- and three-character arrangements are gathered in separate lists. They
                    ' have different lengths, so none collide, and "1234" contributes 24 + 24 = 48
                    ' entries.
                    MakePermutations(i.ToCharArray, String.Empty, 4, permutationsMM)
                    lista.AddRange(permutationsMM)
                    Dim permutationsCC As List(Of String) = New List(Of String)
                    MakePermutations(i.ToCharArray, String.Empty, 3, permutationsCC)
                    lista.AddRange(permutationsCC)
                Next
            Case ENModalidadeZoo.U
                For Each i In listaitens
                    lista.Add(i)
                Next
            Case ENModalidadeZoo.G
                For Each i In listaitens
                    If complemento.IndexOf("|N1N2|") >= 0 Then
                        lista.Add(i)       ' Grupos com a Centena Dezena,,,,
                        lista.Add(i & "+")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N2|") >= 0 Then
                        lista.Add(i & "+")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                        lista.Add(i & "M")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                        lista.Add(i)        ' Grupos com a Centena Dezena unidade de qq jeito ,,,,
                        lista.Add(i & "+")  ' Grupos com a Dezena unidade de qq jeito,
                        lista.Add(i & "M")  ' Grupos com a Dezena unidade de qq jeito ,,,,,
                    Else
                        lista.Add(i)        ' só as Grupos
                    End If
                Next
            Case ENModalidadeZoo.DG
                For Each i In listaitens
                    ' Each item is a comma list, and every unordered pair is emitted with the two
                    ' values sorted as strings, so "05,01" gives "01,05". The sort is textual, so
                    ' "3,12" gives "12,3". Repeated values are not removed, and an item with a
                    ' single value produces nothing.
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            Dim ordenado() As String = {i1(j), i1(k)}
                            System.Array.Sort(ordenado)
                            Dim s As String = ordenado(0) & "," & ordenado(1)
                            If complemento.IndexOf("|N1N2|") >= 0 Then
                                lista.Add(s)        ' duques com a Centena Dezena,,,,
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                lista.Add(s & "M")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                lista.Add(s)        ' duques com a  Dezena unidade e Centena de qq jeito ,,,,
                                lista.Add(s & "+")  ' duques com a Centena unidade de qq jeito,
                                lista.Add(s & "M")  ' duques com a CentenaDezena unidade de qq jeito ,,,,,
                            Else
                                lista.Add(s)        ' só as duques
                            End If
                        Next
                    Next
                Next
            ' DGC expands exactly like DG, including the complemento variants.
            Case ENModalidadeZoo.DGC
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            Dim ordenado() As String = {i1(j), i1(k)}
                            System.Array.Sort(ordenado)
                            Dim s As String = ordenado(0) & "," & ordenado(1)
                            If complemento.IndexOf("|N1N2|") >= 0 Then
                                lista.Add(s)        ' duques com a Centena Dezena,,,,
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                lista.Add(s & "M")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                lista.Add(s)        ' duques com a  Dezena unidade e Centena de qq jeito ,,,,
                                lista.Add(s & "+")  ' duques com a Centena unidade de qq jeito,
                                lista.Add(s & "M")  ' duques com a CentenaDezena unidade de qq jeito ,,,,,
                            Else
                                lista.Add(s)        ' só as duques
                            End If
                        Next
                    Next
                Next
            Case ENModalidadeZoo.TG
                For Each i In listaitens
                    ' TG: every three-value subset, sorted as text. Four values give 4 triples,
                    ' doubled to 8 when |N1N2| is present.
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                Dim ordenado() As String = {i1(j), i1(k), i1(l1)}
                                System.Array.Sort(ordenado)
                                Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2)
                                If complemento.IndexOf("|N1N2|") >= 0 Then
                                    lista.Add(s)        '  com a Centena Dezena,,,,
                                    lista.Add(s & "+")  '  com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                    lista.Add(s & "+")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                    lista.Add(s & "M")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                    lista.Add(s)        ' com a  Dezena unidade e Centena de qq jeito ,,,,
                                    lista.Add(s & "+")  ' com a Centena unidade de qq jeito,
                                    lista.Add(s & "M")  ' com a CentenaDezena unidade de qq jeito ,,,,,
                                Else
                                    lista.Add(s)        ' só as certo
                                End If
                            Next
                        Next
                    Next
                Next
            ' TGC expands exactly like TG.
            Case ENModalidadeZoo.TGC
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                Dim ordenado() As String = {i1(j), i1(k), i1(l1)}
                                System.Array.Sort(ordenado)
                                Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2)
                                If complemento.IndexOf("|N1N2|") >= 0 Then
                                    lista.Add(s)        '  com a Centena Dezena,,,,
                                    lista.Add(s & "+")  '  com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                    lista.Add(s & "+")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                    lista.Add(s & "M")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                    lista.Add(s)        ' com a  Dezena unidade e Centena de qq jeito ,,,,
                                    lista.Add(s & "+")  ' com a Centena unidade de qq jeito,
                                    lista.Add(s & "M")  ' com a CentenaDezena unidade de qq jeito ,,,,,
                                Else
                                    lista.Add(s)        ' só as certo
                                End If
                            Next
                        Next
                    Next
                Next
            Case ENModalidadeZoo.P
                For Each s As String In listaitens
                    ' P items are pairs. With |VV| each variant also gets the reversed pair joined
                    ' by "-" instead of ",", so "03,15" with no position token gives "03,15" and
                    ' "15-03". An item without a comma fails on sp(1) only when |VV| is present.
                    Dim sp() As String = s.Split(","c)
                    If complemento.IndexOf("|N1N2|") >= 0 Then
                        lista.Add(s)     ' centena com a unidade apenas dezena e duque não
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0)) ' centena com a unidade apenas dezena e duque não
                        End If

                        lista.Add(s & "+")     ' centena com a unidade apenas dezena e duque não
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0) & "+") ' centena com a unidade apenas dezena e duque não
                        End If
                    ElseIf complemento.IndexOf("|N2|") >= 0 Then
                        lista.Add(s & "+")     ' centena só uma vez diferente ordem com a unidade
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0) & "+") ' centena com a unidade apenas dezena e duque não
                        End If
                    ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                        lista.Add(s & "M")     ' centena só uma vez diferente ordem com a unidade
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0) & "M") ' centena com a unidade apenas dezena e duque não
                        End If
                    ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                        ' For |NTTN| the P variants come in the order plain, "M", "+", which
                        ' differs from the plain, "+", "M" order used by the other modes.
                        lista.Add(s)    ' centena qq lugar
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0)) ' centena com a unidade apenas dezena e duque não
                        End If

                        lista.Add(s & "M")  ' centena só uma vez diferente ordem com a unidade
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0) & "M") ' centena com a unidade apenas dezena e duque não
                        End If
                        lista.Add(s & "+")  ' centena só uma vez diferente ordem com a unidade
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0) & "+") ' centena com a unidade apenas dezena e duque não
                        End If
                    Else
                        lista.Add(s)        ' só as certo
                        If complemento.IndexOf("|VV|") >= 0 Then
                            lista.Add(sp(1) & "-" & sp(0)) ' centena com a unidade apenas dezena e duque não
                        End If
                    End If
                Next
            ' DZ items get the same complemento variants as G, without any splitting.
            Case ENModalidadeZoo.DZ
                For Each i In listaitens
                    If complemento.IndexOf("|N1N2|") >= 0 Then
                        lista.Add(i)       ' Grupos com a Centena Dezena,,,,
                        lista.Add(i & "+")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N2|") >= 0 Then
                        lista.Add(i & "+")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                        lista.Add(i & "M")  ' Grupos com a Dezena ,,,,,,
                    ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                        lista.Add(i)        ' Grupos com a Centena Dezena unidade de qq jeito ,,,,
                        lista.Add(i & "+")  ' Grupos com a Dezena unidade de qq jeito,
                        lista.Add(i & "M")  ' Grupos com a Dezena unidade de qq jeito ,,,,,
                    Else
                        lista.Add(i)        ' só as Grupos
                    End If
                Next
            ' DDZ expands into sorted pairs with the complemento variants, the same as DG.
            Case ENModalidadeZoo.DDZ
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            Dim ordenado() As String = {i1(j), i1(k)}
                            System.Array.Sort(ordenado)
                            Dim s As String = ordenado(0) & "," & ordenado(1)
                            If complemento.IndexOf("|N1N2|") >= 0 Then
                                lista.Add(s)        ' duques com a Centena Dezena,,,,
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                lista.Add(s & "+")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                lista.Add(s & "M")  ' duques com a Dezena ,,,,,,
                            ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                lista.Add(s)        ' duques com a  Dezena unidade e Centena de qq jeito ,,,,
                                lista.Add(s & "+")  ' duques com a Centena unidade de qq jeito,
                                lista.Add(s & "M")  ' duques com a CentenaDezena unidade de qq jeito ,,,,,
                            Else
                                lista.Add(s)        ' só as duques
                            End If
                        Next
                    Next
                Next
            ' TDZ expands into sorted triples with the complemento variants, the same as TG.
            Case ENModalidadeZoo.TDZ
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                Dim ordenado() As String = {i1(j), i1(k), i1(l1)}
                                System.Array.Sort(ordenado)
                                Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2)
                                If complemento.IndexOf("|N1N2|") >= 0 Then
                                    lista.Add(s)        '  com a Centena Dezena,,,,
                                    lista.Add(s & "+")  '  com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                    lista.Add(s & "+")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                    lista.Add(s & "M")  ' com a Dezena ,,,,,,
                                ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                    lista.Add(s)        ' com a  Dezena unidade e Centena de qq jeito ,,,,
                                    lista.Add(s & "+")  ' com a Centena unidade de qq jeito,
                                    lista.Add(s & "M")  ' com a CentenaDezena unidade de qq jeito ,,,,,
                                Else
                                    lista.Add(s)        ' só as certo
                                End If
                            Next
                        Next
                    Next
                Next
            Case ENModalidadeZoo.MCD
                For Each s In listaitens
                    lista.Add(s)
                    ' "1234" gives "1234", "234" and "34". The item needs at least four
                    ' characters.
                    lista.Add(s.Substring(1, 3))
                    lista.Add(s.Substring(2, 2))
                Next
            ' GC and MP pass the items through unchanged, and complemento is ignored.
            Case ENModalidadeZoo.GC
                For Each s In listaitens
                    lista.Add(s)
                Next
            Case ENModalidadeZoo.MP
                For Each s In listaitens
                    lista.Add(s)
                Next
            Case ENModalidadeZoo.DZDZ
                For Each i In listaitens
                    Dim permutations As List(Of String) = New List(Of String)
                    ' DZDZ uses 2-character arrangements: "12" gives "12" and "21", "11" gives
                    ' only "11", and "123" gives 6.
                    MakePermutations(i.ToCharArray, String.Empty, 2, permutations)
                    lista.AddRange(permutations)
                Next
            Case ENModalidadeZoo.DDZC
                ' DDZC gives sorted pairs only, with no complemento variants, for example
                ' "01,05,09" gives 3 pairs.
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            Dim ordenado() As String = {i1(j), i1(k)}
                            System.Array.Sort(ordenado)
                            Dim s As String = ordenado(0) & "," & ordenado(1)
                            lista.Add(s)    ' Milhares com um duque sem mais nada
                        Next
                    Next
                Next
            Case ENModalidadeZoo.MD
                For Each s In listaitens
                    lista.Add(s)
                    ' MD adds the item and its characters 3–4: "1234" gives "1234" and "34".
                    lista.Add(s.Substring(2, 2))
                Next
            Case ENModalidadeZoo.CD
                For Each s In listaitens
                    lista.Add(s)
                    ' CD takes the two characters after the first, so "1234" gives "23" and "123"
                    ' also gives "23".
                    lista.Add(s.Substring(1, 2))
                Next
            Case ENModalidadeZoo.TDZC
                ' TDZC gives sorted triples only, with no complemento variants.
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                Dim ordenado() As String = {i1(j), i1(k), i1(l1)}
                                System.Array.Sort(ordenado)
                                Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2)
                                lista.Add(s)
                            Next
                        Next
                    Next
                Next

            Case ENModalidadeZoo.QUAG
                ' QUAG takes every four-value subset: 5 values give 5 quadras and 6 give 15, each
                ' multiplied by the number of complemento variants.
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                For m1 As Integer = l1 + 1 To i1.Length - 1
                                    Dim ordenado() As String = {i1(j), i1(k), i1(l1), i1(m1)}
                                    System.Array.Sort(ordenado)
                                    Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2) & "," & ordenado(3)
                                    If complemento.IndexOf("|N1N2|") >= 0 Then
                                        lista.Add(s)        ' quadras com a Centena Dezena,,,,
                                        lista.Add(s & "+")  ' quadras com a Dezena ,,,,,,
                                    ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                        lista.Add(s & "+")  ' quadras com a Dezena ,,,,,,
                                    ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                        lista.Add(s & "M")  ' quadras com a Dezena ,,,,,,
                                    ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                        lista.Add(s)        ' quadras com a  Dezena unidade e Centena de qq jeito ,,,,
                                        lista.Add(s & "+")  ' quadras com a Centena unidade de qq jeito,
                                        lista.Add(s & "M")  ' quadras com a CentenaDezena unidade de qq jeito ,,,,,
                                    Else
                                        lista.Add(s)        ' só as certo
                                    End If
                                Next
                            Next
                        Next
                    Next
                Next
            Case ENModalidadeZoo.QUIG
                ' QUIG takes every five-value subset: 6 values give 6 and 7 give 21, with the same
                ' variant suffixes as QUAG.
                For Each i In listaitens
                    Dim i1() As String = i.Split(","c)
                    For j As Integer = 0 To i1.Length - 1
                        For k As Integer = j + 1 To i1.Length - 1
                            For l1 As Integer = k + 1 To i1.Length - 1
                                For m1 As Integer = l1 + 1 To i1.Length - 1
                                    For n As Integer = m1 + 1 To i1.Length - 1
                                        Dim ordenado() As String = {i1(j), i1(k), i1(l1), i1(m1), i1(n)}
                                        System.Array.Sort(ordenado)
                                        Dim s As String = ordenado(0) & "," & ordenado(1) & "," & ordenado(2) & "," & ordenado(3) & "," & ordenado(4)
                                        If complemento.IndexOf("|N1N2|") >= 0 Then
                                            lista.Add(s)        ' quadras com a Centena Dezena,,,,
                                            lista.Add(s & "+")  ' quadras com a Dezena ,,,,,,
                                        ElseIf complemento.IndexOf("|N2|") >= 0 Then
                                            lista.Add(s & "+")  ' quadras com a Dezena ,,,,,,
                                        ElseIf complemento.IndexOf("|N12N|") >= 0 Then
                                            lista.Add(s & "M")  ' quadras com a Dezena ,,,,,,
                                        ElseIf complemento.IndexOf("|NTTN|") >= 0 Then
                                            lista.Add(s)        ' quadras com a  Dezena unidade e Centena de qq jeito ,,,,
                                            lista.Add(s & "+")  ' quadras com a Centena unidade de qq jeito,
                                            lista.Add(s & "M")  ' quadras com a CentenaDezena unidade de qq jeito ,,,,,
                                        Else
                                            lista.Add(s)        ' só as certo
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    Next
                Next
        End Select
        Return lista
    End Function
    ''' <summary>
    ''' Recursive arrangement builder. Each call appends one character and recurses on a copy of the
    ''' pool with that position removed, so every input position is used at most once. A branch
    ''' stops when the text reaches outputLength, and a branch that runs out of pool before then
    ''' adds nothing. Trace for "112" with length 2: the branches produce
    ''' "11","12","11","12","21","21", and deduplication leaves "11","12","21".
    ''' </summary>
    Public Shared Sub MakePermutations(possibleArray As Char(), permutation As String, outputLength As Integer, ByRef result As ICollection(Of String))
        If permutation.Length >= outputLength Then
            ' permutation complete, add it to results (if not already present)
            If (Not result.Contains(permutation)) Then
                result.Add(permutation)
            End If
            Return
        End If

        For index As Integer = 0 To possibleArray.Length - 1
            ' A fresh copy per branch keeps sibling branches from seeing each other's removals.
            Dim temp As List(Of Char) = possibleArray.ToList()
            temp.RemoveAt(index)
            MakePermutations(temp.ToArray(), permutation & possibleArray(index), outputLength, result)
        Next
    End Sub
    ''' <summary>
    ''' Reads the minimum stake from the band of the TabelaZoo that governs the mode. Several modes
    ''' share a band: MM, SM, MC, MMCC, MCD and MD use FaixaM, CC and CD use FaixaC, and DZDZ uses
    ''' FaixaDZ. A Nothing table fails on the first band access.
    ''' </summary>
    Public Shared Function GetValorMinimo(m As ENModalidadeZoo, tab As TabelaZoo) As Decimal
        Select Case m
            Case ENModalidadeZoo.M
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.MM
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.SM
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.C
                Return tab.FaixaC.VlApostaMinima
            Case ENModalidadeZoo.CC
                Return tab.FaixaC.VlApostaMinima
            Case ENModalidadeZoo.MC
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.MMCC
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.U
                Return tab.FaixaU.VlApostaMinima
            Case ENModalidadeZoo.G
                Return tab.FaixaG.VlApostaMinima
            Case ENModalidadeZoo.DG
                Return tab.FaixaDG.VlApostaMinima
            Case ENModalidadeZoo.DGC
                Return tab.FaixaDGC.VlApostaMinima
            Case ENModalidadeZoo.TG
                Return tab.FaixaTG.VlApostaMinima
            Case ENModalidadeZoo.TGC
                Return tab.FaixaTGC.VlApostaMinima
            Case ENModalidadeZoo.P
                Return tab.FaixaP.VlApostaMinima
            Case ENModalidadeZoo.DZ
                Return tab.FaixaDZ.VlApostaMinima
            Case ENModalidadeZoo.DDZ
                Return tab.FaixaDDZ.VlApostaMinima
            Case ENModalidadeZoo.TDZ
                Return tab.FaixaTDZ.VlApostaMinima
            Case ENModalidadeZoo.L
                Return tab.FaixaL.VlApostaMinima

            Case ENModalidadeZoo.MCD
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.GC
                Return tab.FaixaGC.VlApostaMinima
            Case ENModalidadeZoo.MP
                Return tab.FaixaMP.VlApostaMinima
            Case ENModalidadeZoo.DZDZ
                Return tab.FaixaDZ.VlApostaMinima
            Case ENModalidadeZoo.DDZC
                Return tab.FaixaDDZC.VlApostaMinima
            Case ENModalidadeZoo.MD
                Return tab.FaixaM.VlApostaMinima
            Case ENModalidadeZoo.CD
                Return tab.FaixaC.VlApostaMinima
            Case ENModalidadeZoo.TDZC
                Return tab.FaixaTDZC.VlApostaMinima
            Case ENModalidadeZoo.QUAG
                Return tab.FaixaQUAG.VlApostaMinima
            Case ENModalidadeZoo.QUIG
                Return tab.FaixaQUIG.VlApostaMinima
        End Select
        ' Reached only for values outside the enum, and Nothing as a Decimal returns 0.
        Return Nothing
    End Function
    ''' <summary>
    ''' Mirrors GetValorMinimo with the same band sharing, but reads the maximum stake. Values
    ''' outside the enum give 0.
    ''' </summary>
    Public Shared Function GetValorMaximo(m As ENModalidadeZoo, tab As TabelaZoo) As Decimal
        Select Case m
            Case ENModalidadeZoo.M
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.MM
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.SM
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.C
                Return tab.FaixaC.VlApostaMaxima
            Case ENModalidadeZoo.CC
                Return tab.FaixaC.VlApostaMaxima
            Case ENModalidadeZoo.MC
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.MMCC
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.U
                Return tab.FaixaU.VlApostaMaxima
            Case ENModalidadeZoo.G
                Return tab.FaixaG.VlApostaMaxima
            Case ENModalidadeZoo.DG
                Return tab.FaixaDG.VlApostaMaxima
            Case ENModalidadeZoo.DGC
                Return tab.FaixaDGC.VlApostaMaxima
            Case ENModalidadeZoo.TG
                Return tab.FaixaTG.VlApostaMaxima
            Case ENModalidadeZoo.TGC
                Return tab.FaixaTGC.VlApostaMaxima
            Case ENModalidadeZoo.P
                Return tab.FaixaP.VlApostaMaxima
            Case ENModalidadeZoo.DZ
                Return tab.FaixaDZ.VlApostaMaxima
            Case ENModalidadeZoo.DDZ
                Return tab.FaixaDDZ.VlApostaMaxima
            Case ENModalidadeZoo.TDZ
                Return tab.FaixaTDZ.VlApostaMaxima
            Case ENModalidadeZoo.L
                Return tab.FaixaL.VlApostaMaxima

            Case ENModalidadeZoo.MCD
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.GC
                Return tab.FaixaGC.VlApostaMaxima
            Case ENModalidadeZoo.MP
                Return tab.FaixaMP.VlApostaMaxima
            Case ENModalidadeZoo.DZDZ
                Return tab.FaixaDZ.VlApostaMaxima
            Case ENModalidadeZoo.DDZC
                Return tab.FaixaDDZC.VlApostaMaxima
            Case ENModalidadeZoo.MD
                Return tab.FaixaM.VlApostaMaxima
            Case ENModalidadeZoo.CD
                Return tab.FaixaC.VlApostaMaxima
            Case ENModalidadeZoo.TDZC
                Return tab.FaixaTDZC.VlApostaMaxima
            Case ENModalidadeZoo.QUAG
                Return tab.FaixaQUAG.VlApostaMaxima
            Case ENModalidadeZoo.QUIG
                Return tab.FaixaQUIG.VlApostaMaxima
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Groups cover four dezenas each: (d−1)\4+1 maps 37 to 36\4+1 = 10, giving "10". 1–4 give "01"
    ''' and 97–99 give "25", while 0 is treated as the last dezena of group 25. Values above 99 or
    ''' below 0 raise the exception, and non-numeric text fails in CInt.
    ''' </summary>
    Public Shared Function GetGrupoFromDezena(dezena As String) As String
        Select Case CInt(dezena)
            Case 0
                Return "25"
            Case 1 To 99
                Return CInt(((CInt(dezena) - 1) \ 4 + 1)).ToString("00")
            Case Else
                Throw New Exception("dezena invalida >=0 <=99")
        End Select
    End Function
    Public Shared Function GetDezenasFromGrupo(grupo As String) As List(Of String)
        ' First dezena of the group: group 10 gives 1 + 9·4 = 37, so the result is
        ' "37","38","39","40".
        Dim d As Integer = 1 + ((CInt(grupo) - 1) * 4)
        Dim lista As New List(Of String)
        lista.Add(d.ToString("00"))
        lista.Add((d + 1).ToString("00"))
        lista.Add((d + 2).ToString("00"))
        ' Group 25 starts at 97, and its fourth dezena, 100, is written "00", matching
        ' GetGrupoFromDezena. The group is not range-checked, so "26" yields "101" through "104".
        lista.Add(Iif((d + 3) = 100, "00", (d + 3).ToString("00")))
        Return lista
    End Function
    ''' <summary>
    ''' Composes the two lookups, so "00" resolves through group "25".
    ''' </summary>
    Public Shared Function GetNomeGrupoFromDezena(dezena As String) As String
        Return GetNomeGrupoFromGrupo(GetGrupoFromDezena(dezena))
    End Function
    ''' <summary>
    ''' CInt accepts "7" and "07" alike. Anything outside 1..25 is echoed back wrapped in "??".
    ''' </summary>
    Public Shared Function GetNomeGrupoFromGrupo(grupo As String) As String
        Select Case CInt(grupo)
            Case 1
                Return "Avestruz"
            Case 2
                Return "Águia"
            Case 3
                Return "Burro"
            Case 4
                Return "Borboleta"
            Case 5
                Return "Cachorro"
            Case 6
                Return "Cabra"
            Case 7
                Return "Carneiro"
            Case 8
                Return "Camelo"
            Case 9
                Return "Cobra"
            Case 10
                Return "Coelho"
            Case 11
                Return "Cavalo"
            Case 12
                Return "Elefante"
            Case 13
                Return "Galo"
            Case 14
                Return "Gato"
            Case 15
                Return "Jacaré"
            Case 16
                Return "Leão"
            Case 17
                Return "Macaco"
            Case 18
                Return "Porco"
            Case 19
                Return "Pavão"
            Case 20
                Return "Peru"
            Case 21
                Return "Touro"
            Case 22
                Return "Tigre"
            Case 23
                Return "Urso"
            Case 24
                Return "Veado"
            Case 25
                Return "Vaca"
            Case Else
                Return "??" & grupo & "??"
        End Select
    End Function

    ''' <summary>
    ''' The values are what ModalidadeZooId stores, so changing them changes existing Ids. DGC (17)
    ''' and TGC (18) sit after L numerically, even though GetOrdem places them beside DG and TG.
    ''' </summary>
    Public Enum ENModalidadeZoo As Integer
        M = 1
        MM = 2
        SM = 3
        C = 4
        CC = 5
        MC = 6
        MMCC = 7
        U = 8
        G = 9
        DG = 10
        TG = 11
        P = 12
        DZ = 13
        DDZ = 14
        TDZ = 15
        L = 16
        DGC = 17
        TGC = 18
        MCD = 19
        GC = 20

        MP = 21
        DZDZ = 22
        DDZC = 23
        MD = 24
        CD = 25
        TDZC = 26
        QUAG = 27
        QUIG = 28
    End Enum
    ''' <summary>
    ''' Pendente is 0, so an uninitialized ENResultado value reads as Pendente.
    ''' </summary>
    Public Enum ENResultado As Integer
        Pendente = 0
        Perdedora = 1
        Vencedora = 2
        Cancelada = 3
    End Enum

End Class
