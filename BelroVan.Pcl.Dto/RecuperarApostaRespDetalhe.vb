''' <summary>
''' Pairs a bet type id (TipoApostaId) with one property per game, each typed as that game's emit
''' request, such as Seninha, Keno, Zoo, Bingo or the several rifa variants. Nothing in the class
''' links TipoApostaId to the property that should be filled, or limits how many are set. A reader
''' presumably selects the property matching the type id. Every request property starts as Nothing
''' until assigned.
''' </summary>
Public Class RecuperarApostaRespDetalhe

    Public Property TipoApostaId As TipoAposta.ENTipo

    Public Overloads Property Seninha As EmitirSeninhaReq
    Public Overloads Property Quininha As EmitirQuininhaReq
    Public Overloads Property Zoo As EmitirZooReq
    Public Overloads Property Esportiva As EmitirApostaReq
    Public Overloads Property Bolao As EmitirBolaoReq
    Public Overloads Property BolaoDezena As EmitirBolaoDezenaReq
    Public Overloads Property Keno As EmitirKenoReq
    Public Overloads Property QuinaSorte As EmitirQuinaSorteReq
    Public Overloads Property SenaSorte As EmitirSenaSorteReq
    Public Overloads Property TimeCerto As EmitirTimeCertoReq
    Public Overloads Property BolaoDralero As EmitirBolaoDraleroReq
    Public Overloads Property RifaDezena As EmitirRifaDezenaReq
    Public Overloads Property Lotinha As EmitirLotinhaReq
    Public Overloads Property RifaGrupo As EmitirRifaGrupoReq
    Public Overloads Property RifaCentena As EmitirRifaCentenaReq
    Public Overloads Property RifaMilhar As EmitirRifaMilharReq
    Public Overloads Property SuperRifa As EmitirSuperRifaReq
    Public Overloads Property LotinhaZenvivik As EmitirLotinhaZenvivikReq
    Public Overloads Property Bingo As EmitirBingoReq
    Public Overloads Property SuperMania As EmitirSuperManiaReq


End Class
