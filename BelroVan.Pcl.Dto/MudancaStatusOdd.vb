Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

''' <summary>
''' Request to set one odd's status; NovoStatus is Aberta when not sent.
''' </summary>
Public Class MudancaStatusOdd

    ''' <summary>
    ''' Id do evento
    ''' </summary>
    Public Property EventoId As Long

    ''' <summary>
    ''' Id do odd
    ''' </summary>
    Public Property OddId As Long


    ''' <summary>
    ''' Novo status
    ''' </summary>
    Public Property [NovoStatus] As EventoOdd.ENStatus = EventoOdd.ENStatus.Aberta

    ''' <summary>
    ''' Usuário responsável pela operação
    ''' </summary>
    Public Property UsuarioId As Integer


    ''' <summary>
    ''' No default, so Historico stays Nothing unless set.
    ''' </summary>
    Public Property [Historico] As String

End Class
