' Defines the status, selection result, slip destination and origin enums nested in Aposta, plus
' two shared functions that turn an ENStatus value into display text. Each function maps every
' listed status to a fixed label. Any other value, such as a cast integer, falls back to "? "
' followed by its enum text. The two functions differ only for Premiada and Apurada.
Imports System.ComponentModel.DataAnnotations

Public Class Aposta
    ''' <summary>
    ''' Members take implicit values from 0 in declaration order, so inserting or reordering them
    ''' changes the number that any stored value refers to.
    ''' </summary>
    Public Enum ENStatus
        Aberta
        Estornada
        Cancelada
        ''' <summary>
        ''' Neither function below reads this Display description; GetStatusNome returns its own
        ''' label "Proc.Parcial" instead.
        ''' </summary>
        <Display(Description:="Proc Parcial")> ProcessamentoParcial
        Premiada
        Apurada
    End Enum

    Public Enum ENResultadoSelecao
        Pendente
        Perdedora
        Vencedora
        Cancelada
    End Enum

    Public Enum ENDestinoSlip
        Impressao
        CompartilhamentoImagem
        CompartilhamentoLink
    End Enum

    Public Enum ENOrigem
        Padrao
        PreVenda
        Rapidinha
        Aplicativo
        Tablet
        AM
        EMISSOR
        PORTALAPOSTAS
    End Enum
    ''' <summary>
    ''' Example: ENStatus.Premiada gives "Premiada". CType(9, Aposta.ENStatus) matches no case and
    ''' gives "? 9", since ToString on an undefined enum value yields the number.
    ''' </summary>
    Public Shared Function GetStatusNome(ByVal s As Aposta.ENStatus) As String
        Dim tmp As String
        Select Case s
            Case Aposta.ENStatus.Aberta
                tmp = "Aberta"
            Case Aposta.ENStatus.Estornada
                tmp = "Estornada"
            Case Aposta.ENStatus.Cancelada
                tmp = "Cancelada"
            Case Aposta.ENStatus.ProcessamentoParcial
                tmp = "Proc.Parcial"
            Case Aposta.ENStatus.Premiada
                tmp = "Premiada"
            Case Aposta.ENStatus.Apurada
                tmp = "Apurada"

            Case Else
                tmp = "? " & s.ToString
        End Select

        Return tmp
    End Function

    ''' <summary>
    ''' Same labels as GetStatusNome except that Premiada and Apurada both become "Processada", so
    ''' callers of this text cannot tell those two apart.
    ''' </summary>
    Public Shared Function GetStatusMascaradoNome(ByVal s As Aposta.ENStatus) As String
        Dim tmp As String
        Select Case s
            Case Aposta.ENStatus.Aberta
                tmp = "Aberta"
            Case Aposta.ENStatus.Estornada
                tmp = "Estornada"
            Case Aposta.ENStatus.Cancelada
                tmp = "Cancelada"
            Case Aposta.ENStatus.ProcessamentoParcial
                tmp = "Proc.Parcial"
            Case Aposta.ENStatus.Premiada
                tmp = "Processada"
            Case Aposta.ENStatus.Apurada
                tmp = "Processada"

            Case Else
                tmp = "? " & s.ToString
        End Select

        Return tmp
    End Function
End Class
