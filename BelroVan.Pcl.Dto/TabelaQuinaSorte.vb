' Describes a Quina-style game's settings and its prize bands. Each band keeps VlPremio equal to
' VlApostaMaxima times FtPremio by recomputing it in both setters and raising a change
' notification for it, while JsonIgnore keeps that derived value out of serialized data.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class TabelaQuinaSorte
  Public Property Permitido As Boolean = False
  Public Shared Function CriarTabelaQuinaSorte() As TabelaQuinaSorte

    ' A plain New would leave Faixas as Nothing.
    Return New TabelaQuinaSorte With {
        .Faixas = New List(Of FaixaQuinaSorte)()
        }

  End Function

  Public Property VlApostaMinima As Decimal = 0

  Public Property Faixas As List(Of FaixaQuinaSorte)

  Public Property VlApostaMaxima As Decimal = 0

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

End Class

Public Class FaixaQuinaSorte : Inherits BindableBase

  Public Property QtDezenas As Integer

  Public Property FtPremio As Integer
    Get
      Return pFtPremio
    End Get
    Set(value As Integer)
      pFtPremio = value
      ' Example: a maximum stake of 2.50 and a factor of 40 give 100.00; the order in which the
      ' two are set does not matter.
      VlPremio = VlApostaMaxima * FtPremio
      OnPropertyChanged(NameOf(FaixaQuinaSorte.VlPremio), "")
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
      OnPropertyChanged(NameOf(FaixaQuinaSorte.VlPremio), "")
    End Set
  End Property
  Dim pVlApostaMaxima As Decimal

  <JsonIgnore>
  Public Property VlPremio As Decimal

End Class
