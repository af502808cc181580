' Carries one agency agreement, as listed in AgenciaDetalhe.Acordos, with its supervisor, issue
' and start dates, installment frequency and value, historical balance, negotiated value and
' status.
Imports BelroVan.Pcl.Dto.AcordoAgencia.ENStatus
Imports System.ComponentModel.DataAnnotations

Public Class AgenciaDetalheAcordo

    Public Property AcordoAgenciaId As Int64

    Public Property SupervisorId As Int32

    Public Property SupervisorNome As String

    Public Property Emissao As Date

    Public Property Inicio As Date

    ''' <summary>
    ''' Frequencia and Historico start as empty strings, while Observacao stays Nothing unless set.
    ''' </summary>
    Public Property Frequencia As String = ""

    Public Property VlParcela As Decimal

    Public Property Historico As String = ""

    Public Property Observacao As String

    Public Property VlSaldoHistorico As Decimal

    Public Property VlNegociado As Decimal

    Public Property Status As AcordoAgencia.ENStatus

End Class
