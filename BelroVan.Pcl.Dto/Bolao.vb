' Bolao and BolaoEvento are plain property containers with no behaviour. A Bolao carries status,
' dates, money rates and its child lists of BolaoEvento and BolaoPremio, and each BolaoEvento
' holds one event's factor, status and score. On WINDOWS_PHONE_APP or Silverlight builds the
' conditional strings start as Nothing, and elsewhere they start as an empty string. Numeric,
' Boolean and enum defaults match on both branches, because Nothing assigned to a value type in
' Visual Basic is its zero value.
Imports Newtonsoft.Json


Public Class Bolao

#Region " Properties "

    ''' <summary>
    ''' The numbers are explicit so the stored or serialized integer stays fixed. Json.NET writes
    ''' enums as numbers by default, so renumbering would change the meaning of existing data.
    ''' </summary>
    Public Enum ENStatus
        Aberto = 0
        Fechado = 1
        Cancelado = 2
        Finalizado = 3
    End Enum

    Public Enum ENDisponibilidade
        Indisponivel = 0
        Disponivel = 1
    End Enum

    Public Enum ENStatusResultado
        Pendente = 0
        Confirmado = 1
    End Enum

    Public Property BolaoId As Long
    Public Property ModalidadeId As Integer
    ''' <summary>
    ''' Unlike most strings here, Icone has no conditional default and starts as an empty string on
    ''' every build.
    ''' </summary>
    Public Property Icone As String = ""
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property PracaRifaId As Integer = Nothing
#Else
    Public Property PracaRifaId As Integer = 0
#End If
    Public Property QtEvento As Integer
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property QtPremio As Integer = Nothing
#Else
    Public Property QtPremio As Integer = 0
#End If
    Public Property TStamp As Byte()
    Public Property Alteracao As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    ''' <summary>
    ''' Strings are the only members whose default really differs between branches: null on phone
    ''' and Silverlight builds, "" elsewhere. Code built for those targets must check for Nothing
    ''' before calling string methods.
    ''' </summary>
    Public Property Observacao As String = Nothing
#Else
    Public Property Observacao As String = ""
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Status As ENStatus = Nothing
#Else
    Public Property Status As ENStatus = ENStatus.Aberto
#End If
    Public Property DataStatus As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property HistoricoStatus As String = Nothing
#Else
    Public Property HistoricoStatus As String = ""
#End If
    Public Property Disponibilidade As ENDisponibilidade
    Public Property Inicio As Date
    Public Property Final As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property RegulamentoId As Integer = Nothing
#Else
    Public Property RegulamentoId As Integer = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property StatusResultado As ENStatusResultado = Nothing
#Else
    Public Property StatusResultado As ENStatusResultado = ENStatusResultado.Pendente
#End If
    Public Property DataResultado As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property ObservacaoResultado As String = Nothing
#Else
    Public Property ObservacaoResultado As String = ""
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property VlBilhete As Decimal = Nothing
#Else
    Public Property VlBilhete As Decimal = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property TxComissao As Decimal = Nothing
#Else
    Public Property TxComissao As Decimal = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property TxRateio As Decimal = Nothing
#Else
    Public Property TxRateio As Decimal = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property VlGarantido As Decimal = Nothing
#Else
    Public Property VlGarantido As Decimal = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property TelaCheia As Boolean = Nothing
#Else
    Public Property TelaCheia As Boolean = False
#End If

    ''' <summary>
    ''' Neither list is created here and both stay Nothing until assigned, so callers must set them
    ''' before adding items.
    ''' </summary>
    Public Property Eventos As List(Of BolaoEvento)
    Public Property Premios As List(Of BolaoPremio)

#End Region

End Class

Public Class BolaoEvento

#Region " Properties "

    ''' <summary>
    ''' This ENStatus is separate from Bolao.ENStatus: here Cancelado is 1, while in Bolao it is 2,
    ''' so values must not be cast from one enum to the other.
    ''' </summary>
    Public Enum ENStatus
        Valido = 0
        Cancelado = 1
    End Enum

    Public Enum ENStatusResultado
        Pendente = 0
        Informado = 1
    End Enum

    Public Property EventoId As Long
    Public Property Fator As Integer
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Status As ENStatus = Nothing
#Else
    Public Property Status As ENStatus = ENStatus.Valido
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Resultado As String = Nothing
#Else
    Public Property Resultado As String = ""
#End If
    Public Property PlacarCasa As Integer
    Public Property PlacarFora As Integer
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property StatusResultado As ENStatusResultado = Nothing
#Else
    Public Property StatusResultado As ENStatusResultado = ENStatusResultado.Pendente
#End If

#End Region

End Class
