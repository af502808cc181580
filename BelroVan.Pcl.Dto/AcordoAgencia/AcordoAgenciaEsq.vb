' Two enums: whether a record is an Acordo or a Renegociacao, and its status (Andamento, Cancelado
' or Finalizado), numbered from 0 in declared order.
Namespace AcordoAgencia
Public Enum ENTipo
	Acordo
	Renegociacao
End Enum

Public Enum ENStatus
	Andamento
	Cancelado
	Finalizado
End Enum
End Namespace
