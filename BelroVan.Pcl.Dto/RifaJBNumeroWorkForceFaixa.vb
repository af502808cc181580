''' <summary>
''' Holds five values typed Long, TipoAposta.ENTipo, String and two Int32.
''' </summary>
Public Class RifaJBNumeroWorkForceFaixa

    Public Property EI As Long
    Public Property T As TipoAposta.ENTipo
    Public Property G As String
    Public Property I As Int32
    Public Property F As Int32

End Class
