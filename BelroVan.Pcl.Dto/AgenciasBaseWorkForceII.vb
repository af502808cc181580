' Carries a list of base agency records with a timestamp and next offset.
Imports BelroVan.Pcl.Dto.Agencia

Public Class AgenciasBaseWorkForceII

    Public Property TStamp As DateTime

    Public Property Agencias As List(Of AgenciaBaseWorkForceII)

    Public Property ProximoOffSet As Integer

End Class
