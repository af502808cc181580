' Plain data holder for one history entry that pairs the Andamento and Status values from before
' and after a change. Both pairs use enums nested in Solicitacao.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class SolicitacaoDetailHistorico

    Public Property HistoricoSolicitacaoId As Integer
    Public Property Data As DateTime
    ''' <summary>
    ''' Each Antes/Apos pair is set on its own; nothing here checks that the two values differ.
    ''' </summary>
    Public Property AndamentoAntes As Solicitacao.ENAndamento
    Public Property AndamentoApos As Solicitacao.ENAndamento
    Public Property StatusAntes As Solicitacao.ENStatus
    Public Property StatusApos As Solicitacao.ENStatus
    Public Property TipoHistorico As String
    Public Property UsuarioId As Int32
    Public Property UsuarioNome As String
    Public Property Historico As String
    Public Property Publico As Boolean
    Public Property Anexos As String

End Class
