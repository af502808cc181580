Imports Newtonsoft.Json

''' <summary>
''' Describes one extraction record. Its string fields start empty rather than Nothing. Two
''' read-only properties compute display values from D and are left out of JSON.
''' </summary>
Public Class ExtracaoWorkForce
    Public Property EI As Long
    Public Property No As String = ""
    Public Property St As Extracao.ENStatus = Extracao.ENStatus.Fechada
    Public Property D As Date
    Public Property Lh As String = ""
    Public Property P As Integer
    Public Property T As Extracao.ENTipo
    Public Property S As PracaExtracao.ENSorteio
    Public Property O As Integer
    Public Property Qtc As Integer

    Public Property Tg As String = ""
    Public Property Bg As String = ""

    ''' <summary>
    ''' JsonIgnore keeps this computed value out of serialized output. It runs D through
    ''' Utils.DateServer2Local on every read.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property DL As Date
        Get
            Return Utils.DateServer2Local(D)
        End Get
    End Property

    ''' <summary>
    ''' Formats D itself, not DL, so the label shows the unconverted date with a two-digit year and
    ''' 24-hour time, then a space and No.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property ExtracaoLabel As String
        Get
            Return D.ToString("dd/MM/yy HH:mm") & " " & No
        End Get
    End Property

End Class
