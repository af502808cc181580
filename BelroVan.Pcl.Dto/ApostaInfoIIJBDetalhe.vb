''' <summary>
''' A detail line built for display: the modality, corridas, complement and selection labels start
''' empty, and every amount and count starts at zero, so an unfilled instance shows blanks and
''' zeros. Resultado is a ModalidadeZoo.ENResultado value rather than text, and VlPremio holds the
''' prize.
''' </summary>
Public Class ApostaInfoIIJBDetalhe

    Public Property Sequencia As Integer

    Public Property ModalidadeLabel As String = ""
    Public Property CorridasLabel As String = ""
    Public Property ComplementoLabel As String = ""

    Public Property SelecaoLabel As String = ""

    Public Property ValorNumero As Decimal = 0
    Public Property QtSelecao As Integer = 0
    Public Property QtFracao As Integer = 0
    Public Property ValorFracao As Decimal = 0
    Public Property ValorTotal As Decimal = 0

    Public Property Resultado As ModalidadeZoo.ENResultado

    Public Property VlPremio As Decimal

End Class
