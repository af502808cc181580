''' <summary>
''' Links a ModalidadeId to a RoteiroId, with TaxaAjusteCotacao and DisparoAjusteCotacao decimals
''' plus their AV counterparts.
''' </summary>
Public Class ModalidadeRoteiroWorkForce

    Public Property ModalidadeId As Integer
    Public Property RoteiroId As Integer
    Public Property TaxaAjusteCotacao As Decimal
    Public Property TaxaAjusteCotacaoAV As Decimal
    Public Property DisparoAjusteCotacao As Decimal
    Public Property DisparoAjusteCotacaoAV As Decimal
End Class
