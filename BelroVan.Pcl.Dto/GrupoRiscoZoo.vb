''' <summary>
''' Grupos de Risco de Zoológico. Ex: Normal, Risco, PrivadasRodeio
''' </summary>
Public Class GrupoRiscoZoo
    ''' Código
    Public Property GrupoRiscoZooId As Integer
    ''' Nome do grupo
    Public Property Nome As String = ""
    ''' Indicativo de ativo
    Public Property Ativo As Boolean = True
    ''' Data de alteração
    Public Property Alteracao As Date
    ''' TimeStamp
    Public Property TStamp As Byte()
    ''' Observação
    Public Property Observacao As String = ""
    ''' (Master) Valor da descarga automática M
    Public Property VlDescargaM As Decimal
    ''' (Concessão) Valor da descarga automática C
    Public Property VlDescargaC As Decimal
    ''' (Diretório Zona 2) Valor da descarga automática DZ
    Public Property VlDescargaDZ As Decimal
    ''' (Diretório Grupo 2) Valor da descarga automática G
    Public Property VlDescargaG As Decimal
    ''' (Diretório Zona 2; TV) Valor da descarga automática TDZ
    Public Property VlDescargaTDZ As Decimal
    ''' (Diretório Grupo 2; TV) Valor da descarga automática TG
    Public Property VlDescargaTG As Decimal
    ''' (Diretório Zona 2; Delegado) Valor da descarga automática DDZ
    Public Property VlDescargaDDZ As Decimal
    ''' (Diretório Grupo 2; Delegado) Valor da descarga automática DG
    Public Property VlDescargaDG As Decimal
    ''' Tipo de Descarga Automática
    Public Property TipoDescarga As ENTipoDescarga
    ''' Enum tipo da descarga
    Public Enum ENTipoDescarga As Integer
        ''' Inexistente
        Inexistente = 0
        ''' Manual
        Manual = 1
        ''' Temporizada
        Temporizada = 2
    End Enum
    ''' Deslocamento da descarga (em horas)
    Public Property OffSetDescarga As Integer
    ''' Email para configuração de envio de valor para uma conta de email
    Public Property EmailDescarga As String
    ''' <summary>
    ''' API target for sending the offload value, the counterpart of EmailDescarga. It has no
    ''' initializer, so it stays Nothing until assigned rather than "" as Nome and Observacao do.
    ''' Code that tests whether an API target is configured has to treat both Nothing and an empty
    ''' string as absent.
    ''' </summary>
    Public Property ApiDescarga As String
End Class
