Imports BelroVan.Pcl.Dto.Agencia
''' <summary>
''' Base agency record. AgenciaWorkForceII inherits it and adds the game draws and the bet
''' cancellation type. Limits and identifiers start at zero. The two tags start as empty
''' strings, so they are never Nothing on a new instance unless a caller assigns it.
''' </summary>
Public Class AgenciaBaseWorkForceII

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única agência em operações realizadas sobre a mesma.</summary>
    Public Property AgenciaId As Int32

    ''' <summary>Obtém ou define um valor para designar a identificação de uma agência.</summary>
    Public Property Nome As String

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar um único padrão de agente nas operações realizadas sobre o mesmo.</summary>
    Public Property PadraoAgenteId As Int32

    ''' <summary>Obtém ou define um valor para representar o limite da agência.</summary>
    Public Property VlLimite As Decimal

    ''' <summary>Obtém ou define um valor para representar o limite extra da agência.</summary>
    Public Property VlLimiteExtra As Decimal

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar um único roteiro de agência nas operações realizadas sobre o mesmo.</summary>
    Public Property RoteiroId As Int32

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única conta tesouraria nas operações realizadas sobre a mesma.</summary>
    Public Property ContaTesourariaId As Int32

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única conta tesouraria vinculada nas operações realizadas sobre a mesma.</summary>
    Public Property ContaTesourariaVinculadaId As Int32

    ''' <summary>Obtém ou define uma informação que será exbida nos relatórios gerenciais.</summary>
    Public Property TagInterno As String = ""

    ''' <summary>Obtém ou define uma informação que será publicada em relatórios ao cliente final.</summary>
    Public Property TagPublico As String = ""

End Class
