''' <summary>
''' Declares a generic class over T that defines no members of its own.
''' </summary>
Public Class EnumInfo(Of T)
End Class
