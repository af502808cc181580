' String comparisons in this file ignore case. FaixaQuininha holds a prize tier for a count of
' numbers: setting either the prize factor or the maximum stake recomputes VlPremio as their
' product and notifies listeners through BindableBase. BindableBase raises PropertyChanged for one
' named property, or for every public instance property when the name is empty.
Option Compare Text

Public Class FaixaQuininha : Inherits BindableBase
    Public Property QtDezenas As Integer
    Private pFtPremio As Integer
    Private pVlApostaMaxima As Decimal

    Public Property FtPremio As Integer
        Get
            Return pFtPremio
        End Get
        Set(value As Integer)
            pFtPremio = value
            ' The product uses both current values, so the order they are set in does not matter:
            ' a stake of 10 and a factor of 500 give a VlPremio of 5000. Only VlPremio is
            ' announced, not the property just set.
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    Public Property VlApostaMaxima As Decimal
        Get
            Return pVlApostaMaxima
        End Get
        Set(value As Decimal)
            pVlApostaMaxima = value
            VlPremio = VlApostaMaxima * FtPremio
            OnPropertyChanged("VlPremio")
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()> _
    Public Property VlPremio As Decimal
End Class

Public Class BindableBase : Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Overridable Sub OnPropertyChanged(Optional propertyname As String = "", Optional cap As String = "")
        If propertyname = "" Then
            RefreshProperties()
        Else
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyname))
        End If
    End Sub

    Public Sub RefreshProperty(propertyname As String)
        OnPropertyChanged(propertyname)
    End Sub

    Public Sub RefreshProperties()
        Dim properties = Me.GetType().GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each p In properties
            ' A property name is never empty, so this raises the event directly and does not
            ' recurse.
            OnPropertyChanged(p.Name)
        Next
    End Sub
End Class
