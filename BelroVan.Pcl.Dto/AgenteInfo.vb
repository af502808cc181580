' Plain data carrier for an agent and the records it is linked to. Each linked record appears as
' an integer Id plus a matching name string: agency, locality, route, regional, five PracaExtracao
' entries and a PadraoAgente. A consumer can therefore show the names without separate lookups.
' Unset integers stay 0 and strings stay Nothing.
Imports System.ComponentModel.DataAnnotations

Public Class AgenteInfo
    Public Property AgenteId As Integer
    Public Property Ativo As Boolean
    Public Property Nome As String
    Public Property AgenciaId As Integer
    Public Property AgenciaNome As String
    Public Property LocalidadeId As Integer
    Public Property LocalidadeNome As String
    Public Property RoteiroId As Integer
    Public Property RoteiroNome As String
    Public Property RegionalId As Integer
    Public Property RegionalNome As String
    Public Property PracaExtracaoSeninhaId As Integer
    Public Property PracaExtracaoQuininhaId As Integer
    Public Property PracaExtracaoKenoId As Integer
    Public Property PracaExtracaoQuinaSorteId As Integer
    Public Property PracaExtracaoSenaSorteId As Integer
    Public Property PracaExtracaoSeninhaNome As String
    Public Property PracaExtracaoQuininhaNome As String
    Public Property PracaExtracaoKenoNome As String
    Public Property PracaExtracaoQuinaSorteNome As String
    Public Property PracaExtracaoSenaSorteNome As String
    Public Property PadraoAgenteId As Integer
    Public Property PadraoAgenteNome As String
End Class
