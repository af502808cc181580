' Holds one address as plain data; the generic-collections import serves its e-mail and telephone
' lists. String properties start empty, while Localizacao, TStamp and both lists start as Nothing.
Imports System.Collections.Generic

Public Class Endereco
    Public Property EnderecoId As Integer
    Public Property Nome As String = ""
    Public Property Tipo As ENTipo = ENTipo.Principal
    Public Property Localizacao As Localizacao
    Public Property CepId As String = ""
    Public Property MunicipioId As Integer
    Public Property Bairro As String = ""
    Public Property TipoLogradouro As String = ""
    Public Property Logradouro As String = ""
    Public Property Numero As String = ""
    Public Property Complemento As String = ""
    Public Property PontoReferencia As String = ""
    Public Property Ativo As Boolean
    Public Property TStamp As Byte()
    Public Property Alteracao As DateTime
    Public Property Observacao As String = ""
    Public Property Atualizacao As String = ""
    ''' <summary>
    ''' Nothing until a caller assigns a list, so calling Add on it first throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Property Emails As List(Of Email)
    Public Property Telefones As List(Of Telefone)
    ''' <summary>
    ''' This is a separate type from Email.ENTipo, despite having the same members.
    ''' </summary>
    Public Enum ENTipo
        Principal
        Secundario
    End Enum
End Class
