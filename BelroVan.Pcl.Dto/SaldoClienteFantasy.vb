''' <summary>
''' Client balance record with separate general and withdrawal balances; ClienteId is an Int16.
''' </summary>
Public Class SaldoClienteFantasy
    Property ClienteId As Int16
    Property Email As String
    Property Nome As String
    Property Telefone As String
    Property Apelido As String
    Property VlSaldo As Decimal
    Property VlSaldoSaque As Decimal
End Class
