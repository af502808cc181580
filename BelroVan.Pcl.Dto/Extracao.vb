' Defines the extraction catalogue: enums for availability, game type, status and result status.
' It also has shared helpers that list the offered types, turn a type into a display label and
' build the fixed Time Certo table. ClubeTimeCerto is the row type of that table. Each row pairs a
' two-digit code with the hyphen-joined dezenas it covers: a league group covers a range, and a
' club covers only its own code. No state is shared, and every helper call builds new lists and
' objects.
Imports Newtonsoft.Json
Public Class Extracao

    Public Enum ENDisponibilidade As Integer
        Indisponivel = 0
        Disponivel = 1
    End Enum

    ''' <summary>
    ''' Every member has an explicit integer, so stored or transmitted numbers keep their meaning
    ''' only while these values stay unchanged. Only S6 through SM (0 to 12) are handled by
    ''' LoadTipos and GetTipoExtenso; LT24 and all LT_ members fall outside both.
    ''' </summary>
    Public Enum ENTipo As Integer
        S6 = 0
        S5 = 1
        JB = 2
        KE = 3
        QS = 4
        SS = 5
        TC = 6
        BN = 7
        BI = 8
        LT = 9
        SR = 10
        LD = 11
        SM = 12
        LT24 = 13
        LT_FEDERAL = 14
        LT_LOTECE = 15
        LT_LOTEP = 16
        LT_LOTERJ = 17
        LT_LOTESC = 18
        LT_LOTIMANIA = 19
        LT_MINASNOITE = 20
        LT_NACIONAL = 21
        LT_NORDESTE = 22
        LT_TIMEMANIA = 23
        LT_TRIPLAL = 24
    End Enum


    ''' <summary>
    ''' Numbering does not follow the lifecycle order, because Cancelada (2) sits between Fechada
    ''' (1) and Finalizada (3). Comparisons such as status &gt; Fechada therefore also match
    ''' Cancelada.
    ''' </summary>
    Public Enum ENStatus As Integer
        Aberta = 0 'ainda n acontenceu
        Fechada = 1 'encerrada, mas resultado nao homologado
        Cancelada = 2
        Finalizada = 3 'encerrada e resultado homologado
    End Enum

    Public Enum ENStatusResultado As Integer
        AConfirmar = 0
        Confirmado = 1
    End Enum

    ''' <summary>
    ''' Returns a new list of the thirteen types from S6 to SM, in enum order. LT24 and every LT_
    ''' member are left out, so they are never offered through this list. Each call allocates its
    ''' own list, so a caller may change it freely.
    ''' </summary>
    Public Shared Function LoadTipos() As List(Of ENTipo)

        Dim l = New List(Of ENTipo)

        l.Add(ENTipo.S6)
        l.Add(ENTipo.S5)
        l.Add(ENTipo.JB)
        l.Add(ENTipo.KE)
        l.Add(ENTipo.QS)
        l.Add(ENTipo.SS)
        l.Add(ENTipo.TC)
        l.Add(ENTipo.BN)
        l.Add(ENTipo.BI)
        l.Add(ENTipo.LT)
        l.Add(ENTipo.SR)
        l.Add(ENTipo.LD)
        l.Add(ENTipo.SM)


        Return l

    End Function

    ''' <summary>
    ''' Maps each of the thirteen types from LoadTipos to a fixed label. Any other value reaches
    ''' Case Else.
    ''' </summary>
    Public Shared Function GetTipoExtenso(t As ENTipo) As String

        Select Case t
            Case ENTipo.S5
                Return "Super 5"
            Case ENTipo.S6
                Return "Super 6"
            Case ENTipo.JB
                Return "JB"
            Case ENTipo.KE
                Return "Kenno Div"
            Case ENTipo.QS
                Return "Quina Div"
            Case ENTipo.SS
                Return "Sena Div"
            Case ENTipo.TC
                Return "Time Certo"
            Case ENTipo.BN
                Return "Dralero"
            Case ENTipo.BI
                Return "Bingo"
            Case ENTipo.LT
                Return "Lotinha"
            Case ENTipo.SR
                Return "Super Show"
            Case ENTipo.LD
                Return "Loto Div"
            Case ENTipo.SM
                Return "Super Mania"

            Case Else
                ' Enum.ToString gives the member name, or the number when no member matches. For
                ' example, LT24 yields "LT24???" and a value cast from 99 yields "99???".
                Return t.ToString & "???"
        End Select


    End Function


    ''' <summary>
    ''' Convenience overload for callers without an extraction date; it delegates to the dated
    ''' overload with the current local moment.
    ''' </summary>
    Public Shared Function GetClubesTipoCerto() As List(Of ClubeTimeCerto)

        Return GetClubesTipoCerto(Date.Now)

    End Function

    ''' <summary>
    ''' Builds a fresh list of 57 entries: seven league groups (codes 81 to 87) first, then 50
    ''' single clubs (01 to 50). New objects are created on each call, so setting a field such as
    ''' LabelHora on one result does not carry over to later calls.
    ''' </summary>
    Public Shared Function GetClubesTipoCerto(dataextracao As Date) As List(Of ClubeTimeCerto)

        Dim ListaClubes As New List(Of ClubeTimeCerto)

        ' Group codes start at 81, above the club range, so Dezena alone tells a group from a
        ' club. Codes 81, 82 and 83 split 01 to 50 into 01 to 20, 21 to 40 and 41 to 50.
        ListaClubes.Add(New ClubeTimeCerto("81", "SERIE A", "grupoclubeseriea", ClubeTimeCerto.ENTipoDezena.Liga, "01-02-03-04-05-06-07-08-09-10-11-12-13-14-15-16-17-18-19-20"))
        ListaClubes.Add(New ClubeTimeCerto("82", "SERIE B", "grupoclubeserieb", ClubeTimeCerto.ENTipoDezena.Liga, "21-22-23-24-25-26-27-28-29-30-31-32-33-34-35-36-37-38-39-40"))
        ListaClubes.Add(New ClubeTimeCerto("83", "EUROPEUS", "grupoclubeeuropeu", ClubeTimeCerto.ENTipoDezena.Liga, "41-42-43-44-45-46-47-48-49-50"))


        ' These four groups subdivide the range of group 83: 84 covers 41 to 44, 85 covers 45 to
        ' 47, 86 covers 48 to 49 and 87 covers only 50. Any dezena from 41 to 50 is therefore
        ' covered by two groups.
        ListaClubes.Add(New ClubeTimeCerto("84", "INGLATERRA", "grupoclubeinglaterra", ClubeTimeCerto.ENTipoDezena.Liga, "41-42-43-44"))
        ListaClubes.Add(New ClubeTimeCerto("85", "ESPANHA", "grupoclubeespanha", ClubeTimeCerto.ENTipoDezena.Liga, "45-46-47"))
        ListaClubes.Add(New ClubeTimeCerto("86", "ITALIA", "grupoclubeitalia", ClubeTimeCerto.ENTipoDezena.Liga, "48-49"))
        ListaClubes.Add(New ClubeTimeCerto("87", "FRANCA", "grupoclubefranca", ClubeTimeCerto.ENTipoDezena.Liga, "50"))


        ' Each club covers only its own dezena, so DezenasCobertas equals Dezena and
        ' GetQtDezenasCobertas returns 1. The third argument is the icon key stored in Icone.
        ListaClubes.Add(New ClubeTimeCerto("01", "ATHLETICO PR", "clubeathleticopr", ClubeTimeCerto.ENTipoDezena.Clube, "01"))
        ListaClubes.Add(New ClubeTimeCerto("02", "BAHIA", "clubebahia", ClubeTimeCerto.ENTipoDezena.Clube, "02"))
        ListaClubes.Add(New ClubeTimeCerto("03", "ATLETICO MG", "clubeatleticomg", ClubeTimeCerto.ENTipoDezena.Clube, "03"))
        ListaClubes.Add(New ClubeTimeCerto("04", "GREMIO", "clubegremio", ClubeTimeCerto.ENTipoDezena.Clube, "04"))
        ListaClubes.Add(New ClubeTimeCerto("05", "VITORIA", "clubevitoria", ClubeTimeCerto.ENTipoDezena.Clube, "05"))
        ListaClubes.Add(New ClubeTimeCerto("06", "CRUZEIRO", "clubecruzeiro", ClubeTimeCerto.ENTipoDezena.Clube, "06"))
        ListaClubes.Add(New ClubeTimeCerto("07", "CORINTHIANS", "clubecorinthians", ClubeTimeCerto.ENTipoDezena.Clube, "07"))
        ListaClubes.Add(New ClubeTimeCerto("08", "BOTAFOGO RJ", "clubebotafogo", ClubeTimeCerto.ENTipoDezena.Clube, "08"))
        ListaClubes.Add(New ClubeTimeCerto("09", "FLAMENGO", "clubeflamengo", ClubeTimeCerto.ENTipoDezena.Clube, "09"))
        ListaClubes.Add(New ClubeTimeCerto("10", "FLUMINENSE", "clubefluminense", ClubeTimeCerto.ENTipoDezena.Clube, "10"))
        ListaClubes.Add(New ClubeTimeCerto("11", "FORTALEZA", "clubefortaleza", ClubeTimeCerto.ENTipoDezena.Clube, "11"))
        ListaClubes.Add(New ClubeTimeCerto("12", "CUIABA", "clubecuiaba", ClubeTimeCerto.ENTipoDezena.Clube, "12"))
        ListaClubes.Add(New ClubeTimeCerto("13", "ATLETICO GO", "clubeatleticogo", ClubeTimeCerto.ENTipoDezena.Clube, "13"))
        ListaClubes.Add(New ClubeTimeCerto("14", "INTERNACIONAL", "clubeinternacional", ClubeTimeCerto.ENTipoDezena.Clube, "14"))
        ListaClubes.Add(New ClubeTimeCerto("15", "PALMEIRAS", "clubepalmeiras", ClubeTimeCerto.ENTipoDezena.Clube, "15"))
        ListaClubes.Add(New ClubeTimeCerto("16", "RB BRAGANTINO", "cluberbbragantino", ClubeTimeCerto.ENTipoDezena.Clube, "16"))
        ListaClubes.Add(New ClubeTimeCerto("17", "CRICIUMA", "clubecriciuma", ClubeTimeCerto.ENTipoDezena.Clube, "17"))
        ListaClubes.Add(New ClubeTimeCerto("18", "SAO PAULO", "clubesaopaulo", ClubeTimeCerto.ENTipoDezena.Clube, "18"))
        ListaClubes.Add(New ClubeTimeCerto("19", "JUVENTUDE", "clubejuventude", ClubeTimeCerto.ENTipoDezena.Clube, "19"))
        ListaClubes.Add(New ClubeTimeCerto("20", "VASCO DA GAMA", "clubevasco", ClubeTimeCerto.ENTipoDezena.Clube, "20"))
        ListaClubes.Add(New ClubeTimeCerto("21", "CHAPECOENSE", "clubechapecoense", ClubeTimeCerto.ENTipoDezena.Clube, "21"))
        ListaClubes.Add(New ClubeTimeCerto("22", "AMAZONAS", "clubeamazonas", ClubeTimeCerto.ENTipoDezena.Clube, "22"))
        ListaClubes.Add(New ClubeTimeCerto("23", "MIRASSOL", "clubemirassol", ClubeTimeCerto.ENTipoDezena.Clube, "23"))
        ListaClubes.Add(New ClubeTimeCerto("24", "BRUSQUE", "clubebrusque", ClubeTimeCerto.ENTipoDezena.Clube, "24"))
        ListaClubes.Add(New ClubeTimeCerto("25", "AVAI", "clubeavai", ClubeTimeCerto.ENTipoDezena.Clube, "25"))
        ListaClubes.Add(New ClubeTimeCerto("26", "ITUANO", "clubeituano", ClubeTimeCerto.ENTipoDezena.Clube, "26"))
        ListaClubes.Add(New ClubeTimeCerto("27", "CRB", "clubecrb", ClubeTimeCerto.ENTipoDezena.Clube, "27"))
        ListaClubes.Add(New ClubeTimeCerto("28", "CEARA", "clubeceara", ClubeTimeCerto.ENTipoDezena.Clube, "28"))
        ListaClubes.Add(New ClubeTimeCerto("29", "AMERICA MG", "clubeamericamg", ClubeTimeCerto.ENTipoDezena.Clube, "29"))
        ListaClubes.Add(New ClubeTimeCerto("30", "SPORT RECIFE", "clubesportrecife", ClubeTimeCerto.ENTipoDezena.Clube, "30"))
        ListaClubes.Add(New ClubeTimeCerto("31", "CORITIBA", "clubecoritiba", ClubeTimeCerto.ENTipoDezena.Clube, "31"))
        ListaClubes.Add(New ClubeTimeCerto("32", "GUARANI", "clubeguarani", ClubeTimeCerto.ENTipoDezena.Clube, "32"))
        ListaClubes.Add(New ClubeTimeCerto("33", "OPERARIO", "clubeoperario", ClubeTimeCerto.ENTipoDezena.Clube, "33"))
        ListaClubes.Add(New ClubeTimeCerto("34", "BOTAFOGO SP", "clubebotafogosp", ClubeTimeCerto.ENTipoDezena.Clube, "34"))
        ListaClubes.Add(New ClubeTimeCerto("35", "NOVORIZONTINO", "clubenovohorizontino", ClubeTimeCerto.ENTipoDezena.Clube, "35"))
        ListaClubes.Add(New ClubeTimeCerto("36", "PAYSANDU", "clubepaysandu", ClubeTimeCerto.ENTipoDezena.Clube, "36"))
        ListaClubes.Add(New ClubeTimeCerto("37", "VILA NOVA", "clubevilanova", ClubeTimeCerto.ENTipoDezena.Clube, "37"))
        ListaClubes.Add(New ClubeTimeCerto("38", "PONTE PRETA", "clubepontepreta", ClubeTimeCerto.ENTipoDezena.Clube, "38"))
        ListaClubes.Add(New ClubeTimeCerto("39", "GOIAS", "clubegoias", ClubeTimeCerto.ENTipoDezena.Clube, "39"))
        ListaClubes.Add(New ClubeTimeCerto("40", "SANTOS", "clubesantos", ClubeTimeCerto.ENTipoDezena.Clube, "40"))


        ' These clubs fall inside group 83 and also inside one of groups 84 to 87. For example,
        ' dezena 46 is covered by 83 and by 85.
        ListaClubes.Add(New ClubeTimeCerto("41", "ARSENAL", "clubearsenal", ClubeTimeCerto.ENTipoDezena.Clube, "41"))
        ListaClubes.Add(New ClubeTimeCerto("42", "CHELSEA", "clubechelsea", ClubeTimeCerto.ENTipoDezena.Clube, "42"))
        ListaClubes.Add(New ClubeTimeCerto("43", "LIVERPOOL", "clubeliverpool", ClubeTimeCerto.ENTipoDezena.Clube, "43"))
        ListaClubes.Add(New ClubeTimeCerto("44", "MANCHESTER", "clubemanchesterunited", ClubeTimeCerto.ENTipoDezena.Clube, "44"))
        ListaClubes.Add(New ClubeTimeCerto("45", "ATLETICO MADRID", "clubeatleticodemadrid", ClubeTimeCerto.ENTipoDezena.Clube, "45"))
        ListaClubes.Add(New ClubeTimeCerto("46", "BARCELONA", "clubebarcelona", ClubeTimeCerto.ENTipoDezena.Clube, "46"))
        ListaClubes.Add(New ClubeTimeCerto("47", "REAL MADRID", "cluberealmadrid", ClubeTimeCerto.ENTipoDezena.Clube, "47"))
        ListaClubes.Add(New ClubeTimeCerto("48", "INTERNAZIONALE", "clubeinternazionale", ClubeTimeCerto.ENTipoDezena.Clube, "48"))
        ListaClubes.Add(New ClubeTimeCerto("49", "JUVENTUS", "clubejuventus", ClubeTimeCerto.ENTipoDezena.Clube, "49"))
        ListaClubes.Add(New ClubeTimeCerto("50", "PSG", "clubepsg", ClubeTimeCerto.ENTipoDezena.Clube, "50"))

        Return ListaClubes

    End Function


End Class

''' <summary>
''' One selectable Time Certo option, either a single club or a league group. Its fields are public
''' and mutable, and the constructor never sets LabelHora, so it stays empty unless a caller assigns
''' it.
''' </summary>
Public Class ClubeTimeCerto

    Public Enum ENTipoDezena As Integer
        Clube = 0
        Liga = 1
    End Enum


    Public Dezena As String = ""
    Public Nome As String = ""
    Public Icone As String = ""
    Public TipoDezena As ENTipoDezena = ENTipoDezena.Clube
    ''' <summary>
    ''' Unlike the other strings, this field has no default. The constructor always assigns it, but
    ''' setting it to Nothing later makes GetDezenasCobertasList and GetQtDezenasCobertas throw.
    ''' </summary>
    Public DezenasCobertas As String
    Public LabelHora As String = ""

    ''' <summary>
    ''' Stores the arguments as given, without validation. The helpers below expect dezenascobertas
    ''' to be two-digit codes joined by hyphens.
    ''' </summary>
    Public Sub New(dz As String, nm As String, ic As String, tipo As ENTipoDezena, dezenascobertas As String)
        Me.Dezena = dz
        Me.Nome = nm
        Me.TipoDezena = tipo
        Me.Icone = ic
        Me.DezenasCobertas = dezenascobertas
    End Sub

    ''' <summary>
    ''' Combines the name with the raw covered string. For example, group 85 gives "ESPANHA
    ''' (45-46-47)" and group 87 gives "FRANCA (50)".
    ''' </summary>
    Public Function GetLabel() As String

        Return Me.Nome & " (" & DezenasCobertas & ")"

    End Function

    ''' <summary>
    ''' Splits on hyphens without trimming, sorting or removing duplicates. "45-46-47" gives three
    ''' items and "50" gives one, each kept as a two-digit string.
    ''' </summary>
    Public Function GetDezenasCobertasList() As List(Of String)

        Return DezenasCobertas.Split("-"c).ToList

    End Function

    ''' <summary>
    ''' Counts the split pieces, which is the number of hyphens plus one: 20 for groups 81 and 82,
    ''' 10 for 83, 4 for 84, and 1 for any single club.
    ''' </summary>
    Public Function GetQtDezenasCobertas() As Integer

        Return GetDezenasCobertasList.Count

    End Function

End Class
