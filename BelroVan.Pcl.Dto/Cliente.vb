' Plain client data holder with properties only and no logic; its initializers give each new
' instance fixed starting values.
Imports System
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class Cliente

    Public Property ClienteId As Integer
    Public Property Ativo As Boolean
    Public Property ContaTesourariaId As Integer
    Public Property Classe As ENClasse = ENClasse.Padrao
    Public Property VlLimiteCredito As Decimal
    Public Property Alteracao As DateTime
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property VlSaldo As Decimal = 0D
    ''' <summary>
    ''' These three flags start True, so a fresh instance permits deposits, bets and withdrawals
    ''' until a caller sets them otherwise.
    ''' </summary>
    Public Property PermiteDeposito As Boolean = True
    Public Property PermiteAposta As Boolean = True
    Public Property PermiteSaque As Boolean = True

    Public Enum ENClasse
        Padrao = 0
        Vermelho = 1
        Amarelo = 2
        Verde = 3
    End Enum

End Class
