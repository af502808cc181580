' Plain data holder with auto-properties only and no logic; its strings and TStamp start as
' Nothing.
Option Explicit On
Option Strict On

Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class Agente

    Property AgenteId As Int32
    Property Ativo As Boolean
    Property Alteracao As DateTime
    Property TStamp As Byte()
    Property Observacao As String
    Property AgenciaId As Int32

End Class
