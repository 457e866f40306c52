''' <summary>
''' Carries the input and output data for purchasing, inventory, stock rebuilding, catalog auditing
''' and entity advance and bonus operations as plain property bags with no logic of their own.
''' Requests describe line items through separate line types, and responses report document ids,
''' quantities and messages. Non-nullable numeric fields default to zero when left unset, while the
''' nullable ones can carry Nothing as their own state.
''' </summary>
Friend Class EvaluarVariacionCostoRequestDTO
  Public Property TipoDocumentoCodigo As String
  Public Property SucursalId As Integer
  Public Property CajaSesionId As Long?
  Public Property Lineas As List(Of LineaCompraDTO)
End Class

Friend Class RegistrarTraspasoAlmacenRequestDTO
  Public Property ArticuloId As Integer
  Public Property AlmacenOrigenId As Integer
  Public Property AlmacenDestinoId As Integer
  Public Property Cantidad As Decimal
  Public Property UsuarioId As Integer
  Public Property Concepto As String
  Public Property EnKg As Boolean
  ''' <summary>
  ''' Being nullable, Nothing here stays distinct from a unit id of zero; the non-nullable ids above
  ''' cannot make that distinction.
  ''' </summary>
  Public Property UnidadId As Integer?
  ''' <summary>
  ''' The single-article fields above and this list can both be filled; this type does not say which
  ''' one a consumer reads.
  ''' </summary>
  Public Property Lineas As List(Of LineaTraspasoAlmacenDTO)
End Class

Friend Class RegistrarMovimientoRequestDTO
  Public Property TipoDocumentoCodigo As String
  Public Property SucursalId As Integer
  Public Property AlmacenId As Integer
  Public Property UsuarioId As Integer
  Public Property Lineas As List(Of LineaMovimientoInventarioDTO)
  Public Property Observaciones As String
  ''' <summary>
  ''' Optional like the same field on the purchase-variation request, so callers may leave the cash
  ''' session as Nothing.
  ''' </summary>
  Public Property CajaSesionId As Long?
  Public Property IntentoId As String
End Class

Friend Class RecomponerExistenciaRequestDTO
  Public Property ArticuloId As Integer
  Public Property AlmacenId As Integer
  Public Property UsuarioId As Integer
  Public Property Motivo As String
End Class

''' <summary>
''' Public, unlike the Friend request types, so this type is visible outside the assembly and its
''' members form part of that surface.
''' </summary>
Public Class RecomposicionExistenciaDTO
  Public Property DocumentoId As Long
  Public Property TipoDocumento As String
  Public Property Cantidad As Decimal
  Public Property ExistenciaAntes As Decimal
  Public Property ExistenciaDespues As Decimal
  Public Property Mensaje As String
End Class

''' <summary>
''' Wraps a nullable date so a response can carry "no date" as Nothing inside an object.
''' </summary>
Friend Class FechaOpcionalResponseDTO
  Public Property Fecha As Date?
End Class

''' <summary>
''' Public like RecomposicionExistenciaDTO, so it is also part of the surface outside the assembly.
''' Desde may be Nothing, but TablasVigiladas reads as zero when unset.
''' </summary>
Public Class AuditoriaCatalogosEstadoDTO
  Public Property Desde As Date?
  Public Property TablasVigiladas As Integer
End Class

Friend Class CancelarMovimientoRequestDTO
  Public Property DocumentoId As Long
  Public Property UsuarioId As Integer
  Public Property Motivo As String
End Class

Friend Class DocumentoIdResponseDTO
  Public Property DocumentoId As Long
  Public Property OrdenRemota As String
  Public Property Mensaje As String
End Class

''' <summary>
''' Holds the same three fields as CancelarMovimientoRequestDTO plus an optional cash session id.
''' </summary>
Friend Class CancelarConMotivoRequestDTO
  Public Property DocumentoId As Long
  Public Property UsuarioId As Integer
  Public Property Motivo As String
  Public Property CajaSesionId As Long?
End Class

Friend Class RegistrarAnticipoRequestDTO
  Public Property Familia As String
  Public Property EntidadId As Integer
  Public Property SucursalId As Integer
  Public Property UsuarioId As Integer
  Public Property Importe As Decimal
  Public Property Concepto As String
  ''' <summary>
  ''' Both optional ids on this request accept Nothing, unlike EntidadId and SucursalId, which
  ''' default to zero.
  ''' </summary>
  Public Property FormaPagoId As Integer?
  Public Property CajaSesionId As Long?
  Public Property RepositorioFinancieroId As Integer?
End Class

Friend Class AplicarAnticipoRequestDTO
  Public Property Familia As String
  Public Property AnticipoId As Long
  Public Property UsuarioId As Integer
  ''' <summary>
  ''' One advance maps to a list of applications, while DesaplicarAnticipoRequestDTO names only one
  ''' DocumentoId per request.
  ''' </summary>
  Public Property Aplicaciones As List(Of AplicacionDTO)
End Class

Friend Class DesaplicarAnticipoRequestDTO
  Public Property Familia As String
  Public Property AnticipoId As Long
  Public Property DocumentoId As Long
  Public Property UsuarioId As Integer
  Public Property Motivo As String
End Class

Friend Class RegistrarBonificacionRequestDTO
  Public Property Familia As String
  Public Property EntidadId As Integer
  Public Property SucursalId As Integer
  Public Property UsuarioId As Integer
  ''' <summary>
  ''' Non-nullable, so a request built without a reference document carries zero here.
  ''' </summary>
  Public Property DocumentoReferenciaId As Long
  Public Property Importe As Decimal
  Public Property Concepto As String
End Class
