' Holds one table of game settings and builds, per modality of ModalidadeZoo.ENModalidadeZoo,
' access to that modality's range object (TabelaZooFaixaBaseRoot). CriarTabelaZoo is the expected
' way to get a usable instance, because it fills the lists and every Faixa property. GetFaixas
' then pairs each enum value with the matching Faixa property, and GetFaixa looks one modality up
' in that pairing. Since the pairing reads the properties at call time, any range object replaced
' after creation is what later lookups return.
Imports System.Linq
Imports Newtonsoft.Json

Public Class TabelaZoo
#Region " Factory "
    ''' <summary>
    ''' Returns a table whose lists are empty rather than Nothing and whose Faixa properties each
    ''' hold a fresh range object with its own defaults, so callers can add items or read any
    ''' modality's range without null checks.
    ''' </summary>
    Public Shared Function CriarTabelaZoo() As TabelaZoo

        Dim RetVal As New TabelaZoo

        RetVal.PracasExtracao = New List(Of Integer)
        RetVal.Cotados = New List(Of CotadoZoo)
        ' A TabelaZoo made with plain New skips this step, leaving every Faixa property Nothing,
        ' so GetFaixas would then map every modality to Nothing.
        RetVal.FaixaMC = New TabelaZooFaixaMC
        RetVal.FaixaM = New TabelaZooFaixaM
        RetVal.FaixaMM = New TabelaZooFaixaMM
        RetVal.FaixaSM = New TabelaZooFaixaSM
        RetVal.FaixaC = New TabelaZooFaixaC
        RetVal.FaixaCC = New TabelaZooFaixaCC
        RetVal.FaixaMMCC = New TabelaZooFaixaMMCC
        RetVal.FaixaU = New TabelaZooFaixaU
        RetVal.FaixaG = New TabelaZooFaixaG
        RetVal.FaixaDG = New TabelaZooFaixaDG
        RetVal.FaixaDGC = New TabelaZooFaixaDGC
        RetVal.FaixaTG = New TabelaZooFaixaTG
        RetVal.FaixaTGC = New TabelaZooFaixaTGC
        RetVal.FaixaP = New TabelaZooFaixaP
        RetVal.FaixaDZ = New TabelaZooFaixaDZ
        RetVal.FaixaDDZ = New TabelaZooFaixaDDZ
        RetVal.FaixaTDZ = New TabelaZooFaixaTDZ
        RetVal.FaixaL = New TabelaZooFaixaL
        RetVal.FaixaMCD = New TabelaZooFaixaMCD
        RetVal.FaixaGC = New TabelaZooFaixaGC
        RetVal.FaixaMP = New TabelaZooFaixaMP
        RetVal.FaixaDZDZ = New TabelaZooFaixaDZDZ
        RetVal.FaixaDDZC = New TabelaZooFaixaDDZC
        RetVal.FaixaMD = New TabelaZooFaixaMD
        RetVal.FaixaCD = New TabelaZooFaixaCD
        RetVal.FaixaTDZC = New TabelaZooFaixaTDZC
        RetVal.FaixaQUAG = New TabelaZooFaixaQUAG
        RetVal.FaixaQUIG = New TabelaZooFaixaQUIG

        Return RetVal

    End Function
#End Region

#Region " GetFaixa "
    ''' <summary>
    ''' Rebuilds the whole dictionary from GetFaixas on every call and scans it linearly. For a
    ''' modality with no entry, FirstOrDefault yields a default KeyValuePair whose Value is Nothing,
    ''' so callers get Nothing instead of an exception.
    ''' </summary>
    Function GetFaixa(ByVal m As ModalidadeZoo.ENModalidadeZoo) As TabelaZooFaixaBaseRoot
        Return GetFaixas.FirstOrDefault(Function(xx) xx.Key = m).Value

    End Function
#End Region

#Region " GetFaixas "
    ''' <summary>
    ''' Creates a new dictionary on each call, so changes to it are not kept and do not touch the
    ''' table. Each enum value may be added only once, because Dictionary.Add throws on a duplicate
    ''' key. The values are the current Faixa property objects, so a Faixa property that is Nothing
    ''' yields a Nothing value here.
    ''' </summary>
    Function GetFaixas() As Dictionary(Of ModalidadeZoo.ENModalidadeZoo, TabelaZooFaixaBaseRoot)
        Dim RetVal As New Dictionary(Of ModalidadeZoo.ENModalidadeZoo, TabelaZooFaixaBaseRoot)

        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.M, FaixaM)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MM, FaixaMM)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.SM, FaixaSM)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.C, FaixaC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.CC, FaixaCC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MC, FaixaMC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MMCC, FaixaMMCC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.U, FaixaU)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.G, FaixaG)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DG, FaixaDG)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DGC, FaixaDGC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.TG, FaixaTG)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.TGC, FaixaTGC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.P, FaixaP)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DZ, FaixaDZ)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DDZ, FaixaDDZ)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.TDZ, FaixaTDZ)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.L, FaixaL)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MCD, FaixaMCD)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.GC, FaixaGC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MP, FaixaMP)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DZDZ, FaixaDZDZ)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.DDZC, FaixaDDZC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.MD, FaixaMD)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.CD, FaixaCD)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.TDZC, FaixaTDZC)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.QUAG, FaixaQUAG)
        RetVal.Add(ModalidadeZoo.ENModalidadeZoo.QUIG, FaixaQUIG)

        Return RetVal

    End Function
#End Region

#Region " Propriedades "

#Region " Basicas "
    Public Property PracasExtracao() As List(Of Integer)
    Public Property Titulo() As String = ""
    Public Property Cotados() As List(Of CotadoZoo)
    ''' <summary>
    ''' New tables start as not permitted and with DetalhaVale off, while FracaoNoSlip starts on.
    ''' </summary>
    Public Property Permitido() As Boolean = False
    ''' <summary>
    ''' With no initializer this starts as Padrao, the enum's first and zero value.
    ''' </summary>
    Public Property Operacao() As ENOperacao
    Public Property FracaoNoSlip() As Boolean = True
    Public Property DetalhaVale() As Boolean = False
#End Region

#Region " Faixas "
    Public Property FaixaMC As TabelaZooFaixaMC
    Public Property FaixaM As TabelaZooFaixaM
    Public Property FaixaMM As TabelaZooFaixaMM
    Public Property FaixaSM As TabelaZooFaixaSM
    Public Property FaixaC As TabelaZooFaixaC
    Public Property FaixaCC As TabelaZooFaixaCC
    Public Property FaixaMMCC As TabelaZooFaixaMMCC
    Public Property FaixaU As TabelaZooFaixaU
    Public Property FaixaG As TabelaZooFaixaG
    Public Property FaixaDG As TabelaZooFaixaDG
    Public Property FaixaDGC As TabelaZooFaixaDGC
    Public Property FaixaTG As TabelaZooFaixaTG
    Public Property FaixaTGC As TabelaZooFaixaTGC
    Public Property FaixaP As TabelaZooFaixaP
    Public Property FaixaDZ As TabelaZooFaixaDZ
    Public Property FaixaDDZ As TabelaZooFaixaDDZ
    Public Property FaixaTDZ As TabelaZooFaixaTDZ
    Public Property FaixaL As TabelaZooFaixaL
    Public Property FaixaMCD As TabelaZooFaixaMCD
    Public Property FaixaGC As TabelaZooFaixaGC
    Public Property FaixaMP As TabelaZooFaixaMP
    Public Property FaixaDZDZ As TabelaZooFaixaDZDZ
    Public Property FaixaDDZC As TabelaZooFaixaDDZC
    Public Property FaixaMD As TabelaZooFaixaMD
    Public Property FaixaCD As TabelaZooFaixaCD
    Public Property FaixaTDZC As TabelaZooFaixaTDZC
    Public Property FaixaQUAG As TabelaZooFaixaQUAG
    Public Property FaixaQUIG As TabelaZooFaixaQUIG
#End Region

#Region " Pernas "
    Public Property UrlConsultaAposta As String = ""
#End Region
#End Region

#Region " ENOperacao "

    Public Enum ENOperacao
        Padrao
        Alternativa
    End Enum

#End Region

End Class
