' Filter for a general results query: day count, bet types and two lists of praca ids.
Imports System.Collections.Generic

Public Class ResultadoGeralReq
    Public Property Dias As Integer
    Public Property TiposAposta As List(Of TipoAposta.ENTipo)
    Public Property PracasRifa As List(Of Integer)
    Public Property PracasExtracao As List(Of Integer)

End Class
