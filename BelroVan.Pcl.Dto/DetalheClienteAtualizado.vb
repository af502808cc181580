''' <summary>
''' Groups four Decimal value figures and serves as the base class of DetalhesWebPublicUser.
''' </summary>
Public Class DetalheClienteAtualizado
    Public Property VlLimiteCredito As Decimal
    Public Property VlSaldoContaTesouraria As Decimal
    Public Property VlDisponivelAposta As Decimal
    Public Property VlDisponivelSaque As Decimal
End Class
