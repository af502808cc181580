''' <summary>
''' Carries a PracaExtracaoId, a QtCorridas count and a PracaExtracao.ENSorteio setting.
''' </summary>
Public Class PracaExtracaoWorkForce

    Public Property PracaExtracaoId As Integer
    Public Property QtCorridas As Integer

    Public Property Sorteio As PracaExtracao.ENSorteio

End Class
