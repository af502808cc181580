' BolaoInfo is a display-oriented counterpart of Bolao. It repeats Bolao's fields, adds name and
' ordering strings for the bolao, its modalidade and its praca, and uses BolaoEventoInfo and
' BolaoPremioInfo for its child lists. It reuses the enums nested in Bolao, so status values match
' across both types. Two read-only properties pass the start and end dates through
' Utils.DateServer2Local on each read and are left out of JSON. BolaoPremioInfo holds one prize's
' name, percentage and value, with the same conditional defaults as the other types.
Imports Newtonsoft.Json


Public Class BolaoInfo

#Region " Properties "

    Public Property BolaoId As Long
    Public Property ModalidadeId As Integer
    Public Property Nome As String = ""
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    ''' <summary>
    ''' Unlike Bolao.Icone, this string follows the conditional pattern and is Nothing on phone and
    ''' Silverlight builds.
    ''' </summary>
    Public Property Icone As String = Nothing
#Else
    Public Property Icone As String = ""
#End If
    Public Property QtEvento As Integer
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property QtPremio As Integer = Nothing
#Else
    Public Property QtPremio As Integer = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Observacao As String = Nothing
#Else
    Public Property Observacao As String = ""
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    ''' <summary>
    ''' Nothing converts to enum value 0, so both branches start at Aberto. StatusResultado works
    ''' the same way and starts at Pendente.
    ''' </summary>
    Public Property Status As Bolao.ENStatus = Nothing
#Else
    Public Property Status As Bolao.ENStatus = Bolao.ENStatus.Aberto
#End If
    Public Property DataStatus As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property HistoricoStatus As String = Nothing
#Else
    Public Property HistoricoStatus As String = ""
#End If
    Public Property Disponibilidade As Bolao.ENDisponibilidade
    Public Property Inicio As Date
    Public Property Final As Date
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property RegulamentoId As Integer = Nothing
#Else
    Public Property RegulamentoId As Integer = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property StatusResultado As Bolao.ENStatusResultado = Nothing
#Else
    Public Property StatusResultado As Bolao.ENStatusResultado = Bolao.ENStatusResultado.Pendente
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

    ''' <summary>
    ''' These name and order fields have no initializer, so they start as Nothing on every build.
    ''' </summary>
    Public Property Ordem As String
    Public Property ModalidadeNome As String
    Public Property ModalidadeOrdem As String
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property TelaCheia As Boolean = Nothing
#Else
    Public Property TelaCheia As Boolean = False
#End If

    Public Property Eventos As List(Of BolaoEventoInfo)
    Public Property Premios As List(Of BolaoPremioInfo)
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property PracaRifaId As Integer = Nothing
#Else
    Public Property PracaRifaId As Integer = 0
#End If
    Public Property PracaRifaNome As String
    Public Property PracaRifaOrdem As String

    ''' <summary>
    ''' Recomputed from Inicio on every read, so it follows later changes to Inicio. JsonIgnore
    ''' stops Json.NET from writing it and from trying to set it during deserialization.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property InicioL As Date
        Get
            Return Utils.DateServer2Local(Inicio)
        End Get
    End Property
    <JsonIgnore()> Public ReadOnly Property FinalL As Date
        Get
            Return Utils.DateServer2Local(Final)
        End Get
    End Property
#End Region

End Class

Public Class BolaoPremioInfo

#Region " Properties "

#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Premio As String = Nothing
#Else
    Public Property Premio As String = ""
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    ''' <summary>
    ''' Percentual and Valor are independent fields, and no code here derives one from the other.
    ''' </summary>
    Public Property Percentual As Decimal = Nothing
#Else
    Public Property Percentual As Decimal = 0
#End If
#If WINDOWS_PHONE_APP = "1" Or Silverlight = "1" Then
    Public Property Valor As Decimal = Nothing
#Else
    Public Property Valor As Decimal = 0
#End If

#End Region

End Class
