Imports Newtonsoft.Json

Public Class LogResource

    Public Sub New()
        ' Starts at 1/1/1753, not Date.MinValue, as the property comment requires.
        Data = #1/1/1753#
    End Sub

    Public Property LogResourceId As Long
    ' VAMOS USAR Date no Sqlite para contornar o problema do Double.Minvalue
    Public Property Data As Date

    Public Property Log As String = ""
    Public Property PathOrigem As String = ""
    Public Property PathFinal As String = ""
    Public Property AppId As String = "" 'Toda mudança deverá ter o Update Package, pois contém a versão correta
    Public Property Erro As Erro


    <JsonIgnore()>
    Public ReadOnly Property LogSemCr As String
        Get
            ' Removes only CR+LF pairs and throws if Log is Nothing.
            Return Log.Replace(vbCrLf, "")
        End Get
    End Property

End Class
