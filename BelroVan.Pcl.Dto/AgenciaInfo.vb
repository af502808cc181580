''' <summary>
''' Flat, read-oriented view of an agency that pairs each related id with its display name, so
''' callers need no further lookups. It reuses Agencia's own nested enums for TipoPrestacaoContas
''' and TipoOperacao, so those values carry over between the two classes without conversion.
''' </summary>
Public Class AgenciaInfo

    Public Property AgenciaId As Integer

    Public Property Nome As String

    Public Property Ativo As Boolean

    Public Property RegionalId As Integer

    Public Property RegionalNome As String

    Public Property LocalidadeId As Integer

    Public Property LocalidadeNome As String

    Public Property RoteiroId As Integer

    Public Property RoteiroNome As String

    Public Property AtividadeId As Integer

    Public Property AtividadeNome As String

    Public Property CentroCustoId As Integer

    Public Property CentroCustoNome As String

    Public Property EnderecoId As Integer

    Public Property RepresentanteId As Integer

    Public Property RepresentanteNome As String

    Public Property OperadoraId As Integer

    Public Property OperadoraNome As String

    Public Property TipoPrestacaoContas As Agencia.ENTipoPrestacaoContas

    Public Property TipoOperacao As Agencia.ENTipoOperacao

End Class
