' Holds a Sena-style game's settings and prize bands in the same shape as the Quina table. Each
' band recomputes VlPremio as VlApostaMaxima times FtPremio whenever either input is set and
' raises a change notification, so the derived value follows both; it is not serialized.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class TabelaSenaSorte
  Public Property Permitido As Boolean = False
  Public Shared Function CriarTabelaSenaSorte() As TabelaSenaSorte

    ' The property has no initializer, so only this factory guarantees a list.
    Return New TabelaSenaSorte With {
        .Faixas = New List(Of FaixaSenaSorte)()
        }

  End Function

  Public Property VlApostaMinima As Decimal = 0

  Public Property Faixas As List(Of FaixaSenaSorte)

  Public Property VlApostaMaxima As Decimal = 0

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

End Class


Public Class FaixaSenaSorte : Inherits BindableBase

  Public Property QtDezenas As Integer

  Public Property FtPremio As Integer
    Get
      Return pFtPremio
    End Get
    Set(value As Integer)
      pFtPremio = value
      VlPremio = VlApostaMaxima * FtPremio
      OnPropertyChanged(NameOf(FaixaSenaSorte.VlPremio), "")
    End Set
  End Property
  Dim pFtPremio As Integer

  Public Property VlApostaMaxima As Decimal
    Get
      Return pVlApostaMaxima
    End Get
    Set(value As Decimal)
      pVlApostaMaxima = value
      VlPremio = VlApostaMaxima * FtPremio
      OnPropertyChanged(NameOf(FaixaSenaSorte.VlPremio), "")
    End Set
  End Property
  Dim pVlApostaMaxima As Decimal

  ''' <summary>
  ''' Recomputed by each setter, including the ones run when the object is deserialized.
  ''' </summary>
  <JsonIgnore>
  Public Property VlPremio As Decimal

End Class
