'Reporteria POS: solo lectura, caminando ven_documentos.documento_referencia_id
'y las aplicaciones de pagos (cob_documentos_aplicaciones).
Public Class SeguimientoCompraDTO
	Public Property RaizDocumentoId As Long
	Public Property RaizTipoNombre As String
	Public Property RaizFolioTexto As String
	Public Property RaizAfectaInventario As Boolean
	Public Property RaizAfectaCxCCxP As Boolean
	Public Property ProveedorNombre As String
	'Arbol raiz->descendientes por nivel, con los pagos colgados de cada cargo
	Public Property Nodos As New List(Of NodoCadenaCompraDTO)
	'Renglones del documento raiz del arbol con avance de surtimiento
	'(ven_documentos_detalle)
	Public Property Renglones As New List(Of RenglonSeguimientoCompraDTO)
	''' <summary>
	''' Built only from the root document's lines: the sum of each line's pending quantity times
	''' its unit price.
	''' </summary>
	Public Property ImportePendienteTotal As Decimal
	''' <summary>
	''' Adds every applied amount, so a payment applied to several tracked documents counts once
	''' for each of them.
	''' </summary>
	Public Property PagadoTotal As Decimal
	''' <summary>
	''' Sum of the node balances, leaving out payments and CANCELADO nodes.
	''' </summary>
	Public Property SaldoTotal As Decimal
	''' <summary>
	''' Set only when the root's document type has no business process.
	''' </summary>
	Public Property Aviso As String
End Class
