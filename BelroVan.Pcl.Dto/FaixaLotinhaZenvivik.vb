''' <summary>
''' Holds one prize band per count of numbers and keeps the derived VlPremio equal to VlApostaMaxima
''' times FtPremio, recomputed by either setter before calling OnPropertyChanged("VlPremio").
''' </summary>
Public Class FaixaLotinhaZenvivik
    Inherits BindableBase

    Public Property QtDezenas As Integer

    Private pFtPremio As Integer
    Public Property FtPremio As Integer
        Get
            Return pFtPremio
        End Get
        Set(value As Integer)
            pFtPremio = value
            VlPremio = VlApostaMaxima*FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    Private pVlApostaMaxima As Decimal
    Public Property VlApostaMaxima As Decimal
        Get
            Return pVlApostaMaxima
        End Get
        Set(value As Decimal)
            pVlApostaMaxima = value
            VlPremio = VlApostaMaxima*FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    ''' <summary>
    ''' Left out of JSON and rebuilt on load whichever factor is set last, e.g. VlApostaMaxima 2.50
    ''' with FtPremio 40 gives 100.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VlPremio As Decimal

End Class
