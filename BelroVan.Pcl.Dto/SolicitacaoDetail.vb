' Full solicitacao data extended with its list of history entries.
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

Public Class SolicitacaoDetail
    Inherits SolicitacaoInfoFull

#Region " Propriedades "

    Public Property Historico As List(Of SolicitacaoDetailHistorico)

#End Region

End Class
