''' <summary>
''' Holds only ENModelo, which runs from IDesconhecida at 0 to ISUNMI at 11, with Nenhuma set
''' explicitly to 12.
''' </summary>
Public Class Impressora

    Public Enum ENModelo
        IDesconhecida
        IDPP350
        IRPP300BU
        IPOS8001DD
        IPOS8001DD2
        IMTP3
        IUsbGenerica
        IABCT
        I58MMA
        I58Gertec
        I58LUXPAY
        ISUNMI
        Nenhuma = 12
    End Enum

End Class
