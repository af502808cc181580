''' <summary>
''' Carries a ModalidadeId with its Nome and an Ordem held as text.
''' </summary>
Public Class ModalidadeWorkForce2

    Public Property [ModalidadeId] As Int32
    Public Property [Nome] As String
    Public Property [Ordem] As String


End Class
