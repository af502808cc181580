Public Class RetornarSolicitacaoReq

    ''' <summary>
    ''' Members are implicitly numbered from 0. Newtonsoft writes enums as numbers by default,
    ''' so reordering changes the serialized values.
    ''' </summary>
    Public Enum ENDestino

        ' Última autorização ou execução realizada. Até 2 níveis se houver.
        Solicitante

        ' Autorização N1
        Autorizador1

        ' Autorização N2
        Autorizador2

    End Enum


    ''' <summary>
    ''' When not set, this defaults to Solicitante, the zero member.
    ''' </summary>
    Public Property Destino As ENDestino
    Public Property SolicitacaoId As Integer
    Public Property UsuarioId As Integer
    Public Property Historico As String

End Class
