' Flat data for one bingo card bet: the sala, rodada and cartela ids, its numbers as one string,
' its Aposta result and prize.
Imports System.ComponentModel.DataAnnotations

Public Class ApostaCartelaBingoInfo

    Public Property Sequencia As Int64
    Public Property SalaId As Int64
    Public Property RodadaId As Int64
    Public Property CartelaId As Int64
    Public Property Numeros As String
    Public Property Resultado As Aposta.ENResultadoSelecao
    Public Property VlPremio As Decimal
    Public Property DetalhePremio As String

End Class
