' Extends SolicitacaoInfo with Boolean flags that say which actions are allowed. Every flag is
' False by default and nothing here computes them, so the producer must set each one.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class SolicitacaoInfoFull
    Inherits SolicitacaoInfo

    Public Sub New()

    End Sub
    Property CanComentar As Boolean
    Property CanCancelar As Boolean

    Property CanAutorizar1 As Boolean
    Property CanAutorizar2 As Boolean
    Property CanExecutar1 As Boolean
    Property CanExecutar2 As Boolean
    Property CanAprovar As Boolean

    ''' <summary>
    ''' The CanBack flags are separate from the forward flags, so each direction has to be set on
    ''' its own.
    ''' </summary>
    Property CanBackSolicitacao As Boolean
    Property CanBackAutorizar1 As Boolean
    Property CanBackAutorizar2 As Boolean
End Class
