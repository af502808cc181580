' Lists the bet types as ENTipo codes with static helpers that turn a code into its display name
' or sigla. Load gives every code and LoadBaseExtracao a subset. The instance properties hold a
' bet type record for JSON exchange. The helpers spell out each member by hand. A member added to
' ENTipo therefore shows up in neither list and falls to Case Else in GetNome and GetSigla until
' it is added to each.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Public Class TipoAposta

    ''' <summary>
    ''' Values run without gaps from 1 to 23, and each member name is the two-letter sigla that
    ''' GetSigla returns for it.
    ''' </summary>
    Public Enum ENTipo
        AE = 1 'Aposta Esportiva'
        S6 = 2 'Super 6'
        S5 = 3 'Super 5'
        JB = 4 'JB'

        AV = 5 'Aposta Esportiva AV'

        VC = 6     'Aposta Direta'
        RF = 7    'rifa '
        BO = 8  'Bolão '
        BD = 9  'Bolão de Dezena
        KE = 10  '"Keno do Zenvivik
        QS = 11  '"Quina do Zenvivik
        SS = 12  '"Sena do Zenvivik
        TC = 13  '"Time Certo do Zenvivik

        BN = 14 ' Bolão AE

        BI = 15  'Bingo'
        RD = 16 'Show  de Dezena
        LT = 17 'Lotinha
        RG = 18 'Show de Grupo
        RC = 19 'Show de Centena
        RM = 20 'Show de Mihar
        SR = 21 'Super Show 
        LD = 22 'Loto do Zenvivik
        SM = 23 'Super Mania

    End Enum

    <JsonProperty("TipoApostaId")>
    Public Property TipoApostaId As Integer

    <JsonProperty("Nome")>
    Public Property Nome As String = ""

    <JsonProperty("Sigla")>
    Public Property Sigla As String = ""

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean = False

    <JsonProperty("Alteracao")>
    Public Property Alteracao As DateTime

    <JsonProperty("TStamp")>
    Public Property TStamp As Byte()

    <JsonProperty("Observacao")>
    Public Property Observacao As String = ""

    <JsonProperty("Ordem")>
    Public Property Ordem As String = ""

    ''' <summary>
    ''' Builds a new list on every call, holding all 23 members in ascending numeric order, so a
    ''' caller can change its copy without affecting later calls.
    ''' </summary>
    Public Shared Function Load() As List(Of ENTipo)
        Dim l As New List(Of ENTipo)
        l.Add(ENTipo.AE)
        l.Add(ENTipo.S6)
        l.Add(ENTipo.S5)
        l.Add(ENTipo.JB)
        l.Add(ENTipo.AV)
        l.Add(ENTipo.VC)
        l.Add(ENTipo.RF)
        l.Add(ENTipo.BO)
        l.Add(ENTipo.BD)
        l.Add(ENTipo.KE)
        l.Add(ENTipo.QS)
        l.Add(ENTipo.SS)
        l.Add(ENTipo.TC)
        l.Add(ENTipo.BN)
        l.Add(ENTipo.BI)
        l.Add(ENTipo.RD)
        l.Add(ENTipo.LT)
        l.Add(ENTipo.RG)
        l.Add(ENTipo.RC)
        l.Add(ENTipo.RM)
        l.Add(ENTipo.SR)
        l.Add(ENTipo.LD)
        l.Add(ENTipo.SM)
        Return l
    End Function

    ''' <summary>
    ''' Keeps the order of Load but leaves out AE, AV, VC, RF and BO, which gives 18 members.
    ''' </summary>
    Public Shared Function LoadBaseExtracao() As List(Of ENTipo)
        Dim l As New List(Of ENTipo)
        l.Add(ENTipo.S6)
        l.Add(ENTipo.S5)
        l.Add(ENTipo.JB)
        l.Add(ENTipo.BD)
        l.Add(ENTipo.KE)
        l.Add(ENTipo.QS)
        l.Add(ENTipo.SS)
        l.Add(ENTipo.TC)
        l.Add(ENTipo.BN)
        l.Add(ENTipo.BI)
        l.Add(ENTipo.RD)
        l.Add(ENTipo.LT)
        l.Add(ENTipo.RG)
        l.Add(ENTipo.RC)
        l.Add(ENTipo.RM)
        l.Add(ENTipo.SR)
        l.Add(ENTipo.LD)
        l.Add(ENTipo.SM)
        Return l
    End Function

    ''' <summary>
    ''' Gives back the display text exactly as written, including the doubled space in RD's name and
    ''' the trailing space in SR's. A value outside the enum, for example CType(99, ENTipo), reaches
    ''' Case Else, where ToString yields "99", and the result is "99???".
    ''' </summary>
    Public Shared Function GetNome(t As ENTipo) As String
        Select Case t
            Case ENTipo.AE : Return "Aposta Esportiva"
            Case ENTipo.S6 : Return "Super 6"
            Case ENTipo.S5 : Return "Super 5"
            Case ENTipo.JB : Return "JB"
            Case ENTipo.AV : Return "Aposta Esportiva AV"
            Case ENTipo.VC : Return "Aposta Direta"
            Case ENTipo.RF : Return "Rifa"
            Case ENTipo.BO : Return "Bolão"
            Case ENTipo.BD : Return "Bolão de Dezena"
            Case ENTipo.KE : Return "Keno do Zenvivik"
            Case ENTipo.QS : Return "Quina do Zenvivik"
            Case ENTipo.SS : Return "Sena do Zenvivik"
            Case ENTipo.TC : Return "Time Certo do Zenvivik"
            Case ENTipo.BN : Return "Bolão AE"
            Case ENTipo.BI : Return "Bingo"
            Case ENTipo.RD : Return "Show  de Dezena"
            Case ENTipo.LT : Return "Lotinha"
            Case ENTipo.RG : Return "Show de Grupo"
            Case ENTipo.RC : Return "Show de Centena"
            Case ENTipo.RM : Return "Show de Mihar"
            Case ENTipo.SR : Return "Super Show "
            Case ENTipo.LD : Return "Loto do Zenvivik"
            Case ENTipo.SM : Return "Super Mania"
            Case Else : Return t.ToString() & "???"
        End Select

    End Function

    ''' <summary>
    ''' For every defined member the result equals t.ToString(). An undefined value such as 99 gives
    ''' "99??", with two question marks against the three from GetNome.
    ''' </summary>
    Public Shared Function GetSigla(t As ENTipo) As String
        Select Case t
            Case ENTipo.AE : Return "AE"
            Case ENTipo.S6 : Return "S6"
            Case ENTipo.S5 : Return "S5"
            Case ENTipo.JB : Return "JB"
            Case ENTipo.AV : Return "AV"
            Case ENTipo.VC : Return "VC"
            Case ENTipo.RF : Return "RF"
            Case ENTipo.BO : Return "BO"
            Case ENTipo.BD : Return "BD"
            Case ENTipo.KE : Return "KE"
            Case ENTipo.QS : Return "QS"
            Case ENTipo.SS : Return "SS"
            Case ENTipo.TC : Return "TC"
            Case ENTipo.BN : Return "BN"
            Case ENTipo.BI : Return "BI"
            Case ENTipo.RD : Return "RD"
            Case ENTipo.LT : Return "LT"
            Case ENTipo.RG : Return "RG"
            Case ENTipo.RC : Return "RC"
            Case ENTipo.RM : Return "RM"
            Case ENTipo.SR : Return "SR"
            Case ENTipo.LD : Return "LD"
            Case ENTipo.SM : Return "SM"
            Case Else : Return t.ToString() & "??"
        End Select

    End Function



End Class
