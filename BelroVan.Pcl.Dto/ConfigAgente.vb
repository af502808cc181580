''' <summary>
''' The agent's own settings on this device, saved per user by the app.
''' </summary>
Public Class ConfigAgente

End Class
