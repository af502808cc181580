' Holds a Keno-style game's settings: a permission flag, stake bounds, a count of numbers and a
' list of prize bands, each band having a number count and a prize factor whose setter raises a
' change notification.
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Public Class TabelaKeno
  Public Property Permitido As Boolean = False

  Public Property QtDezenas As Integer = 0

  Public Shared Function CriarTabelaKeno() As TabelaKeno

    ' Seeds ten numbers and an empty band list; a plain New leaves FaixasAcerto as Nothing.
    Return New TabelaKeno With {
        .QtDezenas = 10,
        .FaixasAcerto = New List(Of FaixaAcertoKeno)()
        }

  End Function

  Public Property VlApostaMinima As Decimal = 0

  Public Property FaixasAcerto As List(Of FaixaAcertoKeno)

  Public Property VlApostaMaxima As Decimal = 0

  Public Property VlApostaAConfirmar As Decimal = 0

  Public Property UrlConsultaAposta As String = ""

End Class

Public Class FaixaAcertoKeno : Inherits BindableBase

  Public Property QtDezenas As Integer

  Public Property FtPremio As Integer
    Get
      Return pFtPremio
    End Get
    Set(value As Integer)
      pFtPremio = value
      OnPropertyChanged("VlPremio", "")
    End Set
  End Property
  Dim pFtPremio As Integer

End Class
