''' <summary>
''' Request body carrying a list of Long values that stays Nothing until assigned.
''' </summary>
Public Class BolaoDezenaAtualizacaoWorkForceReq
    Public Property Bs As List(Of Long)
End Class
