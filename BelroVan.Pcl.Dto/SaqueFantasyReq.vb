Imports System.ComponentModel.DataAnnotations
''' <summary>
''' Groups the agent, user, amount, telephone and Impressora.ENModelo printer model sent with one
''' SaqueFantasy request.
''' </summary>
Public Class SaqueFantasyReq

    Public Sub New()

    End Sub

    Public Property AgenteId As Integer
    Public Property UsuarioId As Integer
    Public Property Valor As Decimal
    Public Property Telefone As String
    Public Property ModeloImpressora As Impressora.ENModelo

End Class
