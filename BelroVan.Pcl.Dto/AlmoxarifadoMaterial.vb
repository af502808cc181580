''' <summary>
''' A material held in an agency's store (AgenciaDetalhe.Materiais).
''' </summary>
Public Class AlmoxarifadoMaterial

End Class
