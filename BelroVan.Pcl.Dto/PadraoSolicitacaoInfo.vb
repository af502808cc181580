' Plain data holder with no logic; a new instance starts with Nome empty and Ativo True.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class PadraoSolicitacaoInfo

    Public Property PadraoSolicitacaoId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = True

End Class
