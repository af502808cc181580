Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

''' <summary>
''' Request to set the result of one odd, identified by event, market, odd and band rather than by
''' an odd id.
''' </summary>
Public Class MudancaResultadoOdd

    ''' <summary>
    ''' Id do evento
    ''' </summary>
    Public Property EventoId As Long

    ''' <summary>
    ''' Id do mercado (cada modalidade possui seus mercados que são criados via seeder)
    ''' </summary>
    Public Property MercadoId As Integer

    ''' <summary>
    ''' Identifica o odd a ter o resultado informado (duas casas após o ponto)
    ''' </summary>
    Public Property Odd As String = ""

    ''' <summary>
    ''' Identifica a faixa/goleiro vs goleiro/assitente a ter o resultado informado
    ''' </summary>
    Public Property Faixa As String = ""

    ''' <summary>
    ''' Novo resultado
    ''' </summary>
    Public Property [NovoResultado] As EventoOdd.ENResultado = EventoOdd.ENResultado.Pendente


    ''' <summary>
    ''' Usuário responsável pela operação
    ''' </summary>
    Public Property UsuarioId As Integer


    ''' <summary>
    ''' Excluded from JSON because it is derived and has no setter to read back.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property Chave As String
        Get
            ' Joins the four fields with dots, e.g. event 10, market 3, odd "1.50", band "A" gives
            ' "10.3.1.50.A".
            Return EventoId.ToString & "." & MercadoId.ToString & "." & Odd & "." & Faixa
        End Get
    End Property

End Class
