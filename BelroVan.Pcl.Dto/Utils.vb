' Option Compare Text makes string comparisons in this file, such as ssout = "", ignore case. The
' module provides shared helpers: converting server times to local time, division that returns 0
' for a zero divisor, decimal truncation, mapping an odd's flags and market status to a display
' state, and building or reading small delimited text formats. ServerUtcOffSetS is shared module
' state and must be set before DateServer2Local returns the intended time.
Option Compare Text

#If CF = "NO" Then
Imports System.Xml.Serialization
#End If

Public Module Utils
    ''' <summary>
    ''' Hours subtracted in DateServer2Local; stays 0 unless a caller sets it.
    ''' </summary>
    Public Property ServerUtcOffSetS As Integer = 0

    ''' <summary>
    ''' Adds local offset minus server offset, e.g. server -3 and local +1 gives dtserv plus 4
    ''' hours.
    ''' </summary>
    Public Function DateServer2Local(ByVal dtserv As Date) As Date
        Return dtserv.AddHours(LocaUtcOffSetS() - ServerUtcOffSetS)
    End Function

    ''' <summary>
    ''' Both arguments are evaluated before the call, unlike the If operator, and the result is
    ''' Object, so callers convert it with ToString.
    ''' </summary>
    Public Function Iif(ByVal CONDF As Boolean, ByVal t As Object, ByVal f As Object) As Object
        If CONDF Then Return t Else Return f
    End Function

    ''' <summary>
    ''' Daylight saving is judged for the current moment, not for any date being converted, and the
    ''' Double hours are converted to Integer with VB rounding, e.g. 5.5 becomes 6.
    ''' </summary>
    Public Function LocaUtcOffSetS() As Integer
        If Date.Now.IsDaylightSavingTime Then
            Return System.TimeZoneInfo.Local.BaseUtcOffset.TotalHours + 1
        Else
            Return System.TimeZoneInfo.Local.BaseUtcOffset.TotalHours
        End If
    End Function

    ''' <summary>
    ''' Returns 0 instead of raising DivideByZeroException.
    ''' </summary>
    Public Function TryDiv(ByVal cima As Decimal, ByVal baixo As Decimal) As Decimal
        If baixo = 0 Then Return 0

        Return cima / baixo
    End Function

    Public Function Truncate(value As Decimal, precision As Integer) As Decimal
        Dim result As Decimal
        ' For example, 3.14159 with precision 2 gives power 100, 314.159 truncates to 314 and the
        ' result is 3.14; truncation goes toward zero, so -3.149 gives -3.14.
        Dim power As Decimal = 10 ^ precision
        ' Don't change power to an integer or you may get overflow errors.
        result = Decimal.Truncate(power * value)
        Return result / power
    End Function

    Public Function GetEstadoOdd(ByVal eop As EventoOddRootWorkForce, ByVal validalive As Boolean) As EventoOdd.ENEstadoOdd
        ' Co at or below 1, A False, or St Fechada yield Invisivel before validalive or market
        ' status are looked at.
        If eop.Co <= 1 OrElse Not eop.A OrElse eop.St = EventoOdd.ENStatus.Fechada Then
            'ai, o evento esta invisivel
            Return EventoOdd.ENEstadoOdd.Invisivel
        ElseIf Not validalive Then
            'agora, precisamos saber se, apesar de visivel, ele deve estar habilitado para aposta
            Return EventoOdd.ENEstadoOdd.VisivelInativa
        End If

        ' Only ACTIVE makes the odd bettable; HANDED_OVER and INACTIVE keep it visible but
        ' inactive, while CANCELLED, SETTLED, SUSPENDED and any unlisted status hide it.
        Select Case eop.StsM
            Case EventoOdd.ENStatusMercado.ACTIVE
                Return EventoOdd.ENEstadoOdd.VisivelAtiva
            Case EventoOdd.ENStatusMercado.CANCELLED
                Return EventoOdd.ENEstadoOdd.Invisivel
            Case EventoOdd.ENStatusMercado.HANDED_OVER
                Return EventoOdd.ENEstadoOdd.VisivelInativa
            Case EventoOdd.ENStatusMercado.INACTIVE
                Return EventoOdd.ENEstadoOdd.VisivelInativa
            Case EventoOdd.ENStatusMercado.SETTLED
                Return EventoOdd.ENEstadoOdd.Invisivel
            Case EventoOdd.ENStatusMercado.SUSPENDED
                Return EventoOdd.ENEstadoOdd.Invisivel
        End Select

        Return EventoOdd.ENEstadoOdd.Invisivel
    End Function

    ''' <summary>
    ''' Joins the numbers with "-", each formatted by mascara, e.g. {3, 12} with "00" gives "03-12";
    ''' an empty list gives "".
    ''' </summary>
    Public Function SelecaoList2String(ByVal ss As List(Of Integer), ByVal mascara As String) As String
        Dim ssout As String = ""
        For Each s As Integer In ss
            ssout += Iif(ssout = "", "", "-").ToString + s.ToString(mascara)
        Next

        Return ssout
    End Function

    ''' <summary>
    ''' Inner lists are joined with "-" and groups with "|", e.g. {{1, 2}, {3}} with "0" gives
    ''' "1-2|3".
    ''' </summary>
    Public Function SelecaoList2String(ByVal ss As List(Of List(Of Integer)), ByVal mascara As String) As String
        Dim ssout As String = ""
        For Each sdd As List(Of Integer) In ss
            Dim ssoutl As String = ""
            For Each s As Integer In sdd
                ssoutl += Iif(ssoutl = "", "", "-").ToString + s.ToString(mascara)
            Next
            ssout += Iif(ssout = "", "", "|").ToString + ssoutl
        Next

        Return ssout
    End Function

    ''' <summary>
    ''' Reads "#"-separated key:value entries, matching the key case-insensitively; the first match
    ''' wins and only text up to a second colon is returned, e.g. "a:1#B:2:x" with key "b" gives
    ''' "2". Entries without a colon or starting with one are skipped, and def is returned when
    ''' nothing matches.
    ''' </summary>
    Public Function GetTagValue(tag As String, key As String, def As String) As String
        For Each tv In tag.Split("#"c)
            If tv.IndexOf(":") > 0 AndAlso tv.Split(":"c)(0).ToUpper = key.ToUpper Then
                Return tv.Split(":"c)(1)
            End If
        Next

        Return def
    End Function

    Public Const MinDate As Date = #1/1/1753#

End Module
