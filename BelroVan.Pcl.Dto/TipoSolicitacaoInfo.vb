' Reduced TipoSolicitacao shape with different defaults: Ativo starts False and Ordem empty, not
' True and ZZ.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Public Class TipoSolicitacaoInfo
    Public Property TipoSolicitacaoId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = False
    Public Property Ordem As String = ""
End Class
