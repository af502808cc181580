''' <summary>
''' Holds a regulation record and maps numeric type ids to bolão capabilities through Select Case on
''' the ENTipoBO values. Only ids 4, 5, 11 and 12 count as bolão, and every predicate returns False
''' for any other id. Ids 5 and 11 are the fixed kinds. Ids 4 and 12 allow editing the guaranteed
''' amount, the accumulated rateio and the prize percentage. Only id 4 allows editing the event
''' factor. Ids 5, 11 and 12 allow editing the prize value. Example: id 12 gives IsBolao True,
''' BolaoEFixo False and BolaoEditaValorPremio True.
''' </summary>
Public Class Regulamento

    Public Enum ENTipoBO
        ComplexaAcumuladoRateado4 = 4
        ExataFixoIntegral5 = 5
        ExataFixoRateado11 = 11
        ExataAcumuladoRateado12 = 12
    End Enum

    Property RegulamentoId As Integer
    Property Nome As String = ""
    Property Ativo As Boolean = True
    Property Alteracao As DateTime
    Property TStamp As Byte()
    Property Observacao As String = ""
    Property Texto As String = ""

    Public Shared Function IsBolao(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ComplexaAcumuladoRateado4 : Return True
            Case ENTipoBO.ExataFixoIntegral5 : Return True
            Case ENTipoBO.ExataFixoRateado11 : Return True
            Case ENTipoBO.ExataAcumuladoRateado12 : Return True
        End Select
        Return False
    End Function

    Public Shared Function BolaoEditaFatorEvento(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ComplexaAcumuladoRateado4 : Return True
        End Select
        Return False
    End Function

    Public Shared Function BolaoEditaGarantido(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ComplexaAcumuladoRateado4 : Return True
            Case ENTipoBO.ExataAcumuladoRateado12 : Return True
        End Select
        Return False
    End Function

    Public Shared Function BolaoEFixo(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ExataFixoIntegral5 : Return True
            Case ENTipoBO.ExataFixoRateado11 : Return True
        End Select
        Return False
    End Function

    Public Shared Function BolaoEditaRateioAcumulado(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ComplexaAcumuladoRateado4 : Return True
            Case ENTipoBO.ExataAcumuladoRateado12 : Return True
        End Select
        Return False
    End Function

    Public Shared Function BolaoEditaPercentualPremio(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ComplexaAcumuladoRateado4 : Return True
            Case ENTipoBO.ExataAcumuladoRateado12 : Return True
        End Select
        Return False
    End Function


    Public Shared Function BolaoEditaValorPremio(id As Integer) As Boolean
        Select Case id
            Case ENTipoBO.ExataFixoIntegral5 : Return True
            Case ENTipoBO.ExataFixoRateado11 : Return True
            Case ENTipoBO.ExataAcumuladoRateado12 : Return True
        End Select
        Return False
    End Function

End Class
