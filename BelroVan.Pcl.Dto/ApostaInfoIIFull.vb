' Extends ApostaInfoII with one property per two-letter key, each holding a nested data object. No
' logic runs here, so any key left unassigned stays Nothing.
Imports System.Collections.Generic

Public Class ApostaInfoIIFull
    Inherits ApostaInfoII
    ''' <summary>
    ''' AE and AV share the ApostaInfoIIAEAV shape. BO, RF, JB and BI each have their own type, and
    ''' every other key uses ApostaInfoIIExtracao.
    ''' </summary>
    Property AE As ApostaInfoIIAEAV
    Property AV As ApostaInfoIIAEAV
    Property S5 As ApostaInfoIIExtracao
    Property S6 As ApostaInfoIIExtracao
    Property QS As ApostaInfoIIExtracao
    Property SS As ApostaInfoIIExtracao
    Property KE As ApostaInfoIIExtracao
    Property TC As ApostaInfoIIExtracao
    Property RG As ApostaInfoIIExtracao
    Property RD As ApostaInfoIIExtracao
    Property LT As ApostaInfoIIExtracao
    Property BO As ApostaInfoIIBO
    Property RF As ApostaInfoIIRF
    Property JB As ApostaInfoIIJB
    Property RC As ApostaInfoIIExtracao
    Property RM As ApostaInfoIIExtracao
    Property SR As ApostaInfoIIExtracao
    Property LD As ApostaInfoIIExtracao
    Property BI As ApostaInfoIIBI
    Property SM As ApostaInfoIIExtracao
End Class
Public Class ApostaInfoIIAEAV
    Property QtJogo As Integer
    ''' <summary>
    ''' Detalhes has no initializer, so it is Nothing until assigned.
    ''' </summary>
    Property Detalhes As List(Of ApostaInfoIIAEAVDetalhe)
End Class
