' Holds one treasury entry inside a statement: its event, value, date, and an optional bet or
' voucher number. Each line has its own collection and validation status with user, note and date.
' The Documento label is derived from the two numbers and is not serialized.
Imports Newtonsoft.Json
Public Class PrestacaoContasDetalhe
    Public Property LancamentoTesourariaId As Long
    Public Property EventoTesourariaId As Integer
    Public Property Historico As String = ""
    Public Property Referencia As String
    Public Property ApostaId As Long
    Public Property VoucherId As Long
    Public Property Data As DateTime
    Public Property Valor As Decimal
    ''' <summary>
    ''' A new line counts as executed unless it is set to False.
    ''' </summary>
    Public Property Executado As Boolean = True
    Public Property Observacao As String = ""
    Public Property Interno As Boolean

    ''' <summary>
    ''' ApostaId is checked first, so a bet number wins when both are set. With ApostaId 0 and
    ''' VoucherId 42 the label is "Voucher 42", and with both 0 it is an empty string.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Documento As String
        Get
            If (ApostaId <> 0) Then
                Return "Aposta " & ApostaId.ToString
            ElseIf (VoucherId <> 0) Then
                Return "Voucher " & VoucherId.ToString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' A line starts as Pendente for collection and keeps that status until it is marked Dispensada
    ''' or Coletada.
    ''' </summary>
    Public Property StatusApanha As PrestacaoContas.ENStatusApanha = PrestacaoContas.ENStatusApanha.Pendente
    Public Property UsuarioIdApanha As Integer
    Public Property ObservacaoApanha As String = ""
    Public Property DataApanha As DateTime
    Public Property StatusValidacao As PrestacaoContas.ENStatusValidacao = PrestacaoContas.ENStatusValidacao.Pendente
    Public Property UsuarioIdValidacao As Integer
    Public Property ObservacaoValidacao As String = ""
    Public Property DataValidacao As DateTime
End Class
