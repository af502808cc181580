''' <summary>
''' Plain data holders. GrupoOdd places an odd and its range under a modality, market, coverage,
''' group and column, with its strings starting empty and its coverage at PM. MercadoOdd holds one
''' market odd and can be filled one property at a time or all at once by its full constructor.
''' Modalidade2 describes a modality with its adjustment rates and triggers.
''' </summary>
Public Class GrupoOdd
    Public Property ModalidadeId As Integer
    Public Property Cobertura As Mercado.ENCobertura = Mercado.ENCobertura.PM
    Public Property SequenciaGrupo As Integer
    Public Property NomeGrupo As String = ""
    Public Property SequenciaColuna As Integer
    Public Property NomeColuna As String = ""
    Public Property MercadoId As Integer
    Public Property Odd As String = ""
    Public Property Faixa As String = ""
End Class

Public Class MercadoOdd
    ''' <summary>
    ''' Unlike GrupoOdd, these strings have no initializer, so the parameterless constructor leaves
    ''' them Nothing rather than empty.
    ''' </summary>
    Public Property Odd As String
    Public Property Faixa As String
    Public Property Nome As String
    Public Property NomeFaixa As String
    Public Property Ordem As String
    Public Property OutCome As String
    Public Property SpecialBetValue As String
    Public Property Ativo As Boolean
    ''' <summary>
    ''' Only the parameterless constructor keeps this True, because the full constructor always
    ''' overwrites it with pend.
    ''' </summary>
    Public Property Pendente As Boolean = true

    Public Sub New()
    End Sub

    ''' <summary>
    ''' ord is taken ByRef but only read, so the caller's variable is unchanged.
    ''' </summary>
    Public Sub New(o As string, fx as string, nome as string, nomefx as string, byref ord as string, out as string, spec as string, atvo as boolean, pend as boolean)
        Me.odd = o
        Me.Faixa = fx
        Me.Nome = nome
        Me.NomeFaixa = nomefx
        Me.Ordem = ord
        Me.OutCome = out
        Me.SpecialBetValue = spec
        Me.Ativo = atvo
        Me.Pendente = pend
    End Sub
End Class

Public Class Modalidade2
    Public Property ModalidadeId As Integer
    Public Property Nome As String
    Public Property Simbolo As String
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
    Public Property Observacao As String
    Public Property Ordem As String
    Public Property TaxaAjusteCotacao As Decimal
    Public Property TaxaAjusteCotacaoAV As Decimal
    Public Property ModalidadeIdProvedor As String = ""
    Public Property Duracao As Int32
    Public Property DisparoAjusteCotacao As Decimal
    Public Property DisparoAjusteCotacaoAV As Decimal
End Class
