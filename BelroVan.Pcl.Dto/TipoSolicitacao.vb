' Plain data holder for a Solicitacao type. It also declares the enums that SolicitacaoInfo uses
' for its entity kind and its authorisation, execution and approval rules.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class TipoSolicitacao

    Public Property TipoSolicitacaoId As Integer
    Public Property Nome As String = ""
    Public Property Ativo As Boolean = True
    ''' <summary>
    ''' In an ordinal string sort the default ZZ comes after any other pair of uppercase letters (AB
    ''' &lt; ZZ).
    ''' </summary>
    Public Property Ordem As String = "ZZ"
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String = ""
    ''' <summary>
    ''' Enum numbers are explicit, so reordering members keeps the stored values.
    ''' </summary>
    Public Enum ENTipoEntidade
        SubCentroCusto = 0
        Agencia = 1
        Agente = 2
        Aposta = 3
    End Enum
    Public Enum ENRegraAutorizacao
        Dispensada = 0
        Autorizador1 = 1
        Autorizador2 = 2
    End Enum
    ''' <summary>
    ''' ENRegraExecucao has no Dispensada member and starts at Executor1 = 0.
    ''' </summary>
    Public Enum ENRegraExecucao
        Executor1 = 0
        Executor2 = 1
    End Enum
    Public Enum ENRegraAprovacao
        Dispensada = 0
        Solicitante = 1
    End Enum

    Public Property TipoEntidade As ENTipoEntidade = ENTipoEntidade.SubCentroCusto
End Class
