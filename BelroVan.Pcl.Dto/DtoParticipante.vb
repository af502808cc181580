''' <summary>
''' Plain data classes with auto-implemented properties and no behaviour. Participante carries the
''' full set of fields, including dates and a byte array. ParticipanteInfo, ModalidadeInfo and
''' PaisInfo hold smaller sets of id, name and flag fields.
''' </summary>
Public Class Participante

    Public Property ParticipanteId As Integer

    Public Property Nome As String

    ''' <summary>
    ''' Defaults to False, so a new instance counts as inactive until the flag is set.
    ''' </summary>
    Public Property Ativo As Boolean = False

    Public Property Alteracao As Date

    Public Property TStamp() As Byte()

    Public Property Observacao As String

    Public Property ParticipanteIdProvedor As String

    Public Property NomeProvedor As String

End Class

Public Class ParticipanteInfo

    Public Property ParticipanteId As Integer

    Public Property Nome As String

    Public Property Ativo As Boolean = False

End Class

Public Class ModalidadeInfo

    Public Property ModalidadeId As Integer

    Public Property Nome As String

    Public Property Simbolo As String

    Public Property Ativo As Boolean

    Public Property Ordem As String

End Class


Public Class PaisInfo

    Public Property PaisId As Integer

    Public Property Nome As String = ""

    Public Property Ativo As Boolean = False

End Class
