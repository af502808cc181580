' Links a ModalidadeId to a RoteiroId and carries Decimal adjustment values for that pair, each
' bound to a JSON key of the same name. No property has an initializer, so keys missing from the
' JSON leave zero, False or Nothing.
Imports Newtonsoft.Json

Public Class ModalidadeRoteiro
    <JsonProperty("ModalidadeId")>
    Public Property ModalidadeId As Integer

    <JsonProperty("RoteiroId")>
    Public Property RoteiroId As Integer

    ''' <summary>
    ''' The adjustment values come in pairs, a base field and an AV field; a Decimal with no JSON
    ''' key stays 0.
    ''' </summary>
    <JsonProperty("TaxaAjusteCotacao")>
    Public Property TaxaAjusteCotacao As Decimal

    <JsonProperty("TaxaAjusteCotacaoAV")>
    Public Property TaxaAjusteCotacaoAV As Decimal

    <JsonProperty("Ativo")>
    Public Property Ativo As Boolean

    <JsonProperty("TStamp")>
    Public Property TStamp As Byte()

    <JsonProperty("Alteracao")>
    Public Property Alteracao As DateTime

    ''' <summary>
    ''' Unlike the Observacao fields in the other records, this has no empty-string default and can
    ''' be Nothing.
    ''' </summary>
    <JsonProperty("Observacao")>
    Public Property Observacao As String

    <JsonProperty("DisparoAjusteCotacao")>
    Public Property DisparoAjusteCotacao As Decimal

    <JsonProperty("DisparoAjusteCotacaoAV")>
    Public Property DisparoAjusteCotacaoAV As Decimal


End Class
