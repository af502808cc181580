''' <summary>
''' Carries the signed-in user's identity together with the permission, password and scope settings
''' that govern access. Flags default to False and strings to empty, but Permissoes and
''' UsuariosFinais stay Nothing until assigned.
''' </summary>
Public Class Identidade
    Public Property LoginId As String
    Public Property UsuarioId As Integer
    Public Property Nome As String
    Public Property Administrador As Boolean = False
    Public Property Permissoes As List(Of String)
    Public Property Titulo As String = ""
    Public Property ExigenciaLocalizacao As Usuario.ENExigenciaLocalizacao
    Public Property DiasValidadeSenha As Integer
    Public Property DiasPassado As Integer
    Public Property TodosSubCentroCusto As Boolean = False
    Public Property TodosPadraoAgente As Boolean = False
    Public Property WebTiposAposta As String = ""
    Public Property WebTiposApostaDefault As String = ""

    Public Property Representante As Boolean = False
    Public Property TodasOperadora As Boolean = False
    Public Property UsuariosFinais As List(Of Integer)
End Class
