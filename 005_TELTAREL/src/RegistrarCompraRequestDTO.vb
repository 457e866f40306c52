''' <summary>
''' Request to register a purchase: document type code, supplier, branch, warehouse, user and lines,
''' with optional due date, reference document, currency, cash session and document to modify;
''' freight, indirect and handling costs come as separate amounts.
''' </summary>
Public Class RegistrarCompraRequestDTO
  Public Property TipoDocumentoCodigo As String
  Public Property ProveedorId As Integer
  Public Property SucursalId As Integer
  Public Property AlmacenId As Integer
  Public Property UsuarioId As Integer
  Public Property FechaVencimiento As Date?
  Public Property Lineas As List(Of LineaCompraDTO)
  Public Property Observaciones As String
  Public Property DocumentoReferenciaId As Long?
  Public Property MonedaId As Integer?
  Public Property FleteImporte As Decimal
  Public Property IndirectosImporte As Decimal
  Public Property ManiobrasImporte As Decimal
  Public Property IntentoId As String
  Public Property CajaSesionId As Long?
  Public Property CapturaSinImpuestos As Boolean
  Public Property ModificarDocumentoId As Long?
End Class
