Imports System.ComponentModel.DataAnnotations
Imports BelroVan.Pcl.Dto.Agencia


''' <summary>Degenera-se a entidade agência para disponibilizar à rede de telecomunicações um conjunto de informações necessárias para realizar apostas.</summary>
Public Class AgenciaWorkForceII
    Inherits AgenciaBaseWorkForceII

    ''' <summary>Obtém ou define um objeto que representa a Seninha contida nesta agência.</summary>
    Public Property PracaExtracaoSeninha As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa a Quininha contida nesta agência.</summary>
    Public Property PracaExtracaoQuininha As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa a Keno contida nesta agência.</summary>
    Public Property PracaExtracaoKeno As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa a Quina de sorte contida nesta agência.</summary>
    Public Property PracaExtracaoQuinaSorte As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa a Sena de Sorte contida nesta agência.</summary>
    Public Property PracaExtracaoSenaSorte As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa Time Certo contido nesta agência.</summary>
    Public Property PracaExtracaoTimeCerto As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um conjunto de objetos que representam todas Rifas contidas nesta agência.</summary>
    Public Property PracasRifa As List(Of PracaRifaAgenciaWorkForce)

    ''' <summary>Obtém ou define um objeto que representa SuperRifa contido nesta agência.</summary>
    Public Property PracaExtracaoSuperRifa As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa LotinhaDivertida contido nesta agência.</summary>
    Public Property PracaExtracaoLotinhaZenvivik As PracaExtracaoWorkForce

    ''' <summary>Obtém ou define um objeto que representa Bingo contido nesta agência.</summary>
    Public Property PracaExtracaoBingo As PracaExtracaoWorkForce

    ''' <summary> Obtém ou define um valor que identifica como uma aposta será cancelada em uma agência.</summary>
    Public Property TipoCancelamentoAposta As ENTipoCancelamentoAposta

End Class
