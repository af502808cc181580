''' <summary>
''' Holds one agency's position row: identity, limit and class, the linked account, agent pattern
''' and account group, balances, pending accountability amounts, and locality, route and regional
''' names. It has no logic, so no field here is computed from another.
''' </summary>
Public Class PosicaoTesourariaAgenciaInfo
    Public Property AgenciaId As Int32
    Public Property Nome As String
    Public Property Ativo As Boolean
    Public Property VlLimite As Decimal
    ''' <summary>
    ''' A new instance reads as Verde until Classe is set.
    ''' </summary>
    Public Property Classe As Agencia.ENClasse = Agencia.ENClasse.Verde
    Public Property ContaTesourariaId As Int32
    Public Property ContaTesourariaNome As String
    Public Property PadraoAgenteId As Int32
    Public Property PadraoAgenteNome As String
    Public Property GrupoContaTesourariaId As Int32
    Public Property GrupoContaTesourariaNome As String
    ''' <summary>
    ''' Account, linked and available balances are independent fields, and nothing here keeps them
    ''' consistent with each other.
    ''' </summary>
    Public Property VlSaldoConta As Decimal
    Public Property VlSaldoVinculada As Decimal
    Public Property VlSaldoDisponivel As Decimal
    ''' <summary>
    ''' Stays at DateTime.MinValue when no pending accountability date is set.
    ''' </summary>
    Public Property PrimeiraPendPC As DateTime
    Public Property PrestacaoContasId As Int64
    Public Property PrestacaoContasVlSaldoFInal As Decimal
    Public Property VlPendPCCr As Decimal
    Public Property VlPendPCDb As Decimal
    Public Property PrestacaoContasEmissao As DateTime
    ''' <summary>
    ''' The D, D-1, D-2, D-3, D-7 and valid pending amounts are separate Decimal fields, and no
    ''' relation between them is enforced here.
    ''' </summary>
    Public Property VlPendD As Decimal
    Public Property VlPendAcumuladoDMenos1 As Decimal
    Public Property VlPendAcumuladoDMenos2 As Decimal
    Public Property VlPendAcumuladoDMenos3 As Decimal
    Public Property VlPendAcumuladoDMenos7 As Decimal
    Public Property VlPendAcumuladoValido As Decimal
    Public Property VlSaldoTeorico As Decimal
    Public Property LocalidadeId As Int32
    Public Property LocalidadeNome As String
    Public Property RoteiroId As Int32
    Public Property RoteiroNome As String
    Public Property RegionalId As Int32
    Public Property RegionalNome As String
End Class
