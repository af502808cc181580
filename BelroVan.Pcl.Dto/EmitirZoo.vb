' Carries the request and response data for issuing zoo, quininha and seninha bets, and holds the
' arithmetic that derives counts and amounts for one zoo bet line. An EmitirZooDetalhe is filled
' from the typed entry, then ResolveFracao must run before ResolveValor, because ResolveValor
' reads the QtNumero and QtFracao that ResolveFracao sets. Requests carry detail lines or
' selections plus extraction ids, and response details expose RetornoProcessamento through
' IEmitirApostaResp. Option Compare Text makes string comparisons here, such as the empty check on
' Selecao, case-insensitive.
Option Compare Text
Imports System.ComponentModel.DataAnnotations

Public Class EmitirZooDetalhe
    'Serão enviadas as informações abaixo para cada opção digitada
    Public Property ModalidadeZooId As ModalidadeZoo.ENModalidadeZoo
    Public Property Corridas As String = ""
    Public Property Complemento As String = ""
    Public Property SubSelecao As Integer = 0
    Public Property Selecao As String = ""
    Public Property ValorQuina As Decimal = 0
    Public Property ValorQuadra As Decimal = 0
    Public Property ValorTerno As Decimal = 0
    Public Property Valor As Decimal = 0
    Public Property Rateado As Boolean = True
    'O back-end retorna as informações abaixo pois são calculadas. Dessa forma ficam preservadas e não precisam ser recalculadas no front-end.
    Public Property QtNumero As Integer = 0
    Public Property FtCorrida As Integer = 0
    Public Property ValorNumero As Decimal = 0
    Public Property QtSelecao As Integer = 0
    Public Property QtFracao As Integer = 0
    Public Property ValorFracao As Decimal = 0
    Public Property ValorTotal As Decimal = 0
    Public Property SequenciaVale As Integer = 0
    'Retorno exclusivo: deve expor checkboxes para a inclusao manual desses tipos de apostas.
    'Quando os 4 primeiros forem marcados, um Passe deve ser adicionado no vale
    'Quando a Tele Sena forem marcados, um Invertido deve ser adicionado no vale
    Public Property AddSeco As Boolean = False
    Public Property AddGrupo As Boolean = False
    Public Property AddPasse As Boolean = False
    Public Property AddPasseVV As Boolean = False
    Public Property AddInvertido As Boolean = False
    ''' <summary>
    ''' Sets FtCorrida, QtNumero, QtSelecao and QtFracao from ModalidadeZooId, Corridas, Selecao and
    ''' Complemento, overwriting any values already set; the three Select Case blocks run in order
    ''' because QtSelecao for QUAG and QUIG reuses QtNumero.
    ''' </summary>
    Public Sub ResolveFracao()
        Select Case ModalidadeZooId
            Case ModalidadeZoo.ENModalidadeZoo.L : FtCorrida = 1
            Case ModalidadeZoo.ENModalidadeZoo.MP : FtCorrida = 1
            ' For DDZ, TDZ, DDZC, TDZC, DG and TG the factor depends only on the length of the
            ' Corridas text: a seven-character string gives 2, a six-character one gives 1.
            Case ModalidadeZoo.ENModalidadeZoo.DDZ : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.TDZ : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.DDZC : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.TDZC : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.DG : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.TG : FtCorrida = If(Corridas.Length > 6, 2, 1)
            Case ModalidadeZoo.ENModalidadeZoo.QUAG : FtCorrida = 1
            Case ModalidadeZoo.ENModalidadeZoo.QUIG : FtCorrida = 1
            ' Any modality not listed above takes its factor from the number of items
            ' GetCorridasLista returns for this Corridas text.
            Case Else : FtCorrida = ModalidadeZoo.GetCorridasLista(ModalidadeZooId, Corridas).Count
        End Select

        Select Case ModalidadeZooId
            Case ModalidadeZoo.ENModalidadeZoo.L : QtNumero = 1
            ' The empty check is needed because splitting an empty string still yields one
            ' element, which would count a number that was never typed; "12|34|56" gives 3.
            Case Else : QtNumero = If(Selecao = "", 0, Selecao.Split("|"c).Length)
        End Select

        Select Case ModalidadeZooId
            Case ModalidadeZoo.ENModalidadeZoo.L : QtSelecao = 1
            ' QUAG and QUIG count one selection per pipe-separated number instead of asking
            ' GetSelecaoLista.
            Case ModalidadeZoo.ENModalidadeZoo.QUAG : QtSelecao = QtNumero
            Case ModalidadeZoo.ENModalidadeZoo.QUIG : QtSelecao = QtNumero

            Case Else : QtSelecao = ModalidadeZoo.GetSelecaoLista(ModalidadeZooId, Selecao, Complemento).Count
        End Select

        ' Total fractions are the run factor times the selection count, so FtCorrida 2 and
        ' QtSelecao 4 give QtFracao 8.
        QtFracao = FtCorrida * QtSelecao
    End Sub
    ''' <summary>
    ''' Splits Valor into per-number, total and per-fraction amounts using the counts from
    ''' ResolveFracao. With Valor 10 and QtNumero 4, Rateado gives ValorNumero 2.5 and ValorTotal
    ''' 10, otherwise ValorNumero 10 and ValorTotal 40.
    ''' </summary>
    Public Sub ResolveValor()
        ' A zero count zeroes both amounts instead of dividing by zero.
        If QtNumero = 0 Then
            ValorNumero = 0
            ValorTotal = 0
        Else
            If Rateado Then
                ValorNumero = Valor / QtNumero
                ValorTotal = Valor
            Else
                ValorNumero = Valor
                ValorTotal = Valor * QtNumero
            End If
        End If

        ' Guards the division the same way; with ValorTotal 10 and QtFracao 8, ValorFracao is
        ' 1.25.
        If QtFracao = 0 Then
            ValorFracao = 0
        Else
            ValorFracao = ValorTotal / QtFracao
        End If
    End Sub
End Class
Public Class EmitirQuininhaReq
    Inherits EmitirApostaReqBase

    Public Property FaixaSelecao As Integer
    ''' <summary>
    ''' Each inner list is one group of selected integers for a single bet.
    ''' </summary>
    Public Property Selecoes As List(Of List(Of Integer))
    Public Property Extracoes As List(Of Long)
End Class
Public Class EmitirQuininhaResp
    Public Property LoteCriacaoId As Long
    Public Property SaldoLimite As Decimal
    Public Property Detalhes As List(Of EmitirQuininhaRespDetalhe)
    Public Property RetornoProcessamento As RetornoProcessamento
End Class
''' <summary>
''' Meets IEmitirApostaResp by mapping its own RetornoProcessamento property to the interface
''' member.
''' </summary>
Public Class EmitirQuininhaRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Long
    Public Property ExtracaoData As Date
    Public Property Selecao As String
    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
End Class
Public Class EmitirSeninhaReq
    Inherits EmitirApostaReqBase

    Public Property FaixaSelecao As Integer
    Public Property Selecoes As List(Of List(Of Integer))
    Public Property Extracoes As List(Of Long)
End Class
Public Class EmitirSeninhaResp
    Public Property LoteCriacaoId As Long
    Public Property SaldoLimite As Decimal
    Public Property Detalhes As List(Of EmitirSeninhaRespDetalhe)
    Public Property RetornoProcessamento As RetornoProcessamento
End Class
Public Class EmitirSeninhaRespDetalhe
    Inherits EmitirApostaRespBase
    Implements IEmitirApostaResp

    Public Property ExtracaoId As Long
    Public Property ExtracaoData As Date
    Public Property Selecao As String
    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
End Class
Public Class EmitirZooReq
    Inherits EmitirApostaReqBase

    Public Property VlTotal As Decimal 'Deve ser enviado o Valor total digitado pelo usuário
    Public Property Detalhes As List(Of EmitirZooDetalhe)
    Public Property Extracoes As List(Of Long)
    Public Property ToleranciaExtracaoMinutos As Integer = 0
End Class
Public Class EmitirZooResp
    Public Property LoteCriacaoId As Long
    Public Property SaldoLimite As Decimal
    Public Property Detalhes As List(Of EmitirZooRespDetalhe)
    Public Property Slip As Slip
End Class
''' <summary>
''' Unlike the quininha and seninha details it does not inherit EmitirApostaRespBase, so it declares
''' its own identifying fields and implements the interface directly.
''' </summary>
Public Class EmitirZooRespDetalhe
    Implements IEmitirApostaResp

    Public Property ApostaId As Long 'Número da aposta principal, que é retornado para o front-end no lugar do Localizador.
    Public Property Emissao As Date
    Public Property Localizador As Long
    Public Property UrlConsulta As String 'Se nada vier, o cliente de Sala deve publicar o localizador no lugar.
    Public Property ExtracaoId As Long
    Public Property ExtracaoNome As String = "" 'Só necessário para Slips
    Public Property ExtracaoData As Date
    Public Property ExtracaoLabelHora As String 'Só necessário para Slips
    Public Property RetornoProcessamento As RetornoProcessamento Implements IEmitirApostaResp.RetornoProcessamento
    Public Property DestinoSlip As Aposta.ENDestinoSlip
    Public Property UsuarioIdCriacao As Integer 'Id do usuário criador da aposta. Sera publicado dentro da Sala para a Central.
End Class
