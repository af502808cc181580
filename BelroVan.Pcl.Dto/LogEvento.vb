Imports Newtonsoft.Json

Public Class LogEvento

    ''' <summary>
    ''' Dates start at 1/1/1753, not Date.MinValue, matching the workaround noted on the properties.
    ''' </summary>
    Public Sub New()
        UsuarioId = 0
        Data = #1/1/1753#
        DataGmt = #1/1/1753#
    End Sub

    Public Property LogEventoId As Long
    ' VAMOS USAR Date no Sqlite para contornar o problema do Double.Minvalue
    Public Property Data As Date
    ' VAMOS USAR Date no Sqlite para contornar o problema do Double.Minvalue
    Public Property DataGmt As Date
    Public Property UsuarioId As Integer

    Public Property Log As String = ""
    Public Property EventoId As Long
    Public Property MercadoId As Integer
    Public Property Odd As String = ""
    Public Property Faixa As String = ""
    Public Property Erro As Erro
    Public Property Bags As List (Of KeyValue)

    <JsonIgnore()>
    Public ReadOnly Property LogSemCr As String
        Get
            ' Drops only CR+LF pairs; a lone CR or LF remains. Throws if Log was set to Nothing.
            Return Log.Replace(vbCrLf, "")
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property Chave As String
        Get
            ' Empty when EventoId is 0 or less; e.g. 12, 3, "1.5", "A" gives "12.3.1.5.A".
            If EventoId > 0 Then
                Return EventoId.ToString + "." + MercadoId.ToString + "." + Odd + "." + Faixa
            End If
            Return ""
        End Get
    End Property

End Class
