' Data object pairing an integer PI with a string No; PI defaults to 0 and No to Nothing.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class ParticipanteWorkForce

	Public Property PI As Integer
	Public Property No As String

End Class
