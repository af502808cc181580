' Defines two data-transfer classes for a user: a full record with login fields, password,
' validity date, permission flags and a list of integer ids, and a reduced info view. When the CF
' compile constant equals "NO", UsuarioId and WebTiposAposta carry JsonIgnore, so Json.NET leaves
' them out of serialized output. Several strings start as "" and several flags as False, so a new
' instance carries no Nothing for those properties.
Imports Newtonsoft.Json

Public Class Usuario
#If CF = "NO" Then
    ''' <summary>
    ''' Applies only under the CF = "NO" build; UsuarioId is Overridable, so a derived class can
    ''' redefine it.
    ''' </summary>
    <JsonIgnore()>
#End If
    Public Overridable Property UsuarioId As Integer
    Public Property Nome As String
    Public Property Apelido As String
    Public Property Ativo As Boolean
    Public Property Alteracao As Date
    Public Property TStamp As Byte()
    Public Property Observacao As String
    Public Property Email As String
    Public Property Administrador As Boolean = False
    Public Property Titulo As String
    Public Property ExigenciaLocalizacao As ENExigenciaLocalizacao
    Public Property LoginId As String = ""
    Public Property Telefone As String = ""
    Public Property Senha As String = ""
    Public Property ValidadeSenha As Date
    Public Property TodosSubCentroCusto As Boolean = False
    Public Property TodosPadraoAgente As Boolean = False
    Public Property Representante As Boolean = False
    Public Property DiasPassado As Integer
#If CF = "NO" Then
    <JsonIgnore()>
#End If
    Public Property WebTiposAposta As String = ""
    Public Property WebTiposApostaDefault As String = ""
    Public Property PadraoMovimentacaoMaterialId As Integer
    Public Property TodasOperadora As Boolean = False

    ''' <summary>
    ''' Starts as an empty list, not Nothing, so callers can add ids without a null check.
    ''' </summary>
    Public Property UsuariosFinais As List(Of Integer) = New List(Of Integer)

    Public Enum ENExigenciaLocalizacao
        Obrigatoria
        Opcional
        Nao
    End Enum

    ''' <summary>
    ''' The values carry the same names as the LoginId, Telefone and Email properties.
    ''' </summary>
    Public Enum ENTipoLogon
        LoginId
        Telefone
        Email
    End Enum

End Class

''' <summary>
''' Lighter view of a user without password, timestamp or permission flags, adding PessoaNome, which
''' Usuario lacks.
''' </summary>
Public Class UsuarioInfo

#If CF = "NO" Then
    <JsonIgnore()>
#End If
    Public Overridable Property UsuarioId As Integer
    Public Property Nome As String
    Public Property Apelido As String
    Public Property Ativo As Boolean
    Public Property Email As String
    Public Property Administrador As Boolean = False
    Public Property PessoaNome As String
    Public Property LoginId As String = ""
    Public Property Telefone As String = ""
    Public Property PadraoMovimentacaoMaterialId As Integer

End Class
