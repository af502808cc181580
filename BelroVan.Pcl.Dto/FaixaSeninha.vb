' Bindable prize row that keeps VlPremio equal to VlApostaMaxima times FtPremio. Each of the two
' setters stores its value, recomputes the product and calls OnPropertyChanged for VlPremio only.
' JSON skips VlPremio, so deserializing rebuilds it through those setters.
Imports Newtonsoft.Json

Public Class FaixaSeninha : Inherits BindableBase

    Public Property QtDezenas As Integer
    Public Property FtPremio As Integer
        Set(value As Integer)
            pFtPremio = value
            ' The order of sets does not change the end result: FtPremio 10 then VlApostaMaxima
            ' 2.50 gives 0, then 25.
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
        Get
            Return pFtPremio
        End Get
    End Property

    Public Property VlApostaMaxima As Decimal
        Set(value As Decimal)
            pVlApostaMaxima = value
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
        Get
            Return pVlApostaMaxima
        End Get
    End Property

    <JsonIgnore()>
    Public Property VlPremio As Decimal

    Dim pFtPremio As Integer
    Dim pVlApostaMaxima As Decimal

End Class
