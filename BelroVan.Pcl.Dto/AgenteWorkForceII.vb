Imports System.ComponentModel.DataAnnotations

''' <summary>Degenera-se a entidade agente para disponibilizar à rede de telecomunicações um conjunto de informações necessárias para minimizar o tráfego de dados entre Agência e Servidor Central.</summary>
Public Class AgenteWorkForceII

    ''' <summary> Obtém ou define um valor pelo qual pode-se identificar um único agente nas operações realizadas sobre o mesmo.</summary>
    Public Property AgenteId As Int32

    ''' <summary>Obtém ou define um valor para designar a identificação de um agente.</summary>
    Public Property Nome As String

    ''' <summary>Obtém ou define um valor para acessar o WorkForce.</summary>
    Public Property LoginId As String

    ''' <summary>Obtém ou define um valor pelo qual pode-se identificar uma única agência nas operações realizadas sobre a mesma.</summary>
    Public Property AgenciaId As Int32

End Class
