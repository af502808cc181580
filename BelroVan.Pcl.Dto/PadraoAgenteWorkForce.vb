''' <summary>
''' The agent settings (PadraoAgente) as the work-force app receives them.
''' </summary>
Public Class PadraoAgenteWorkForce
    Inherits PadraoAgente

End Class
