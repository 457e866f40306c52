''' <summary>
''' Plain data-transfer classes carry logistics requests: parts orders, shipment registration with
''' locations and expenses, expense cancellation, freight invoicing, linking a document to a
''' shipment, status changes, and saving drivers and vehicles, plus a single-string response
''' wrapper. They hold no logic. Every request except the driver and vehicle ones carries a
''' UsuarioId, and nullable Integer fields mark optional references.
''' </summary>
Public Class PedidoRefaccionesRequestDTO
    Property SucursalId As Integer
    Property AlmacenRefaccionesId As Integer
    Property ProveedorId As Integer
    Property Lineas As List(Of LineaCompraDTO)
    Property Observaciones As String
    Property UsuarioId As Integer
    ''' <summary>
    ''' Nullable, so a parts order can be sent with no workshop order attached.
    ''' </summary>
    Property OrdenTallerId As Integer?
End Class

Public Class RegistrarEmbarqueRequestDTO
    Property SucursalId As Integer
    Property VehiculoId As Integer
    Property ChoferId As Integer
    Property Fecha As Date
    ''' <summary>
    ''' Document identifiers are Long, the same type as EmbarqueDocumentoRequestDTO.DocumentoId,
    ''' while shipment ids are Integer.
    ''' </summary>
    Property DocumentoIds As List(Of Long)
    Property Observaciones As String
    Property UsuarioId As Integer
    ''' <summary>
    ''' Qualified with LogisticaPos because these types are declared outside TELTAREL.
    ''' </summary>
    Property Ubicaciones As List(Of LogisticaPos.UbicacionEmbarqueDTO)
    Property TipoViaje As String
    Property TransportistaTipo As String
    ''' <summary>
    ''' Nullable, so a shipment can be registered with no provider; CostoFleteTercero is a plain
    ''' Decimal and reads 0 when not set.
    ''' </summary>
    Property ProveedorId As Integer?
    Property CostoFleteTercero As Decimal
    Property Gastos As List(Of LogisticaPos.GastoEmbarqueDTO)
End Class

Public Class GastoEmbarqueRequestDTO
    Property EmbarqueId As Integer
    Property Concepto As String
    Property ProveedorId As Integer?
    Property Importe As Decimal
    Property Observaciones As String
    Property UsuarioId As Integer
End Class

Public Class CancelarGastoEmbarqueRequestDTO
    Property GastoId As Integer
    Property UsuarioId As Integer
    Property Motivo As String
End Class

Public Class FacturarFleteRequestDTO
    Property EmbarqueId As Integer
    Property TipoDocumentoCodigo As String
    Property ClienteId As Integer
    Property ArticuloServicioId As Integer
    Property Importe As Decimal
    Property Observaciones As String
    Property UsuarioId As Integer
End Class

Public Class EmbarqueDocumentoRequestDTO
    Property EmbarqueId As Integer
    Property DocumentoId As Long
    Property UsuarioId As Integer
End Class

Public Class ActualizarEstatusEmbarqueRequestDTO
    Property EmbarqueId As Integer
    ''' <summary>
    ''' A String, so nothing in this class limits which status values are sent.
    ''' </summary>
    Property NuevoEstatus As String
    Property UsuarioId As Integer
    Property Motivo As String
End Class

Public Class GuardarChoferRequestDTO
    Property Id As Integer
    Property Codigo As String
    Property Nombre As String
    Property Telefono As String
    Property LicenciaNumero As String
    ''' <summary>
    ''' A non-nullable Date, so an unset expiry arrives as Date.MinValue rather than Nothing.
    ''' </summary>
    Property LicenciaVigencia As Date
    Property Activo As Boolean
    Property Rfc As String
    Property TipoFiguraClave As String
End Class

Public Class GuardarVehiculoRequestDTO
    Property Id As Integer
    Property Placa As String
    Property NumeroEconomico As String
    Property Marca As String
    Property Modelo As String
    ''' <summary>
    ''' Nullable, unlike the policy and verification dates below, which fall back to Date.MinValue
    ''' when unset.
    ''' </summary>
    Property Anio As Integer?
    Property SucursalId As Integer?
    Property Aseguradora As String
    Property NumeroPoliza As String
    Property PolizaDesde As Date
    Property PolizaHasta As Date
    Property VerificacionHasta As Date
    Property Kilometraje As Decimal
    Property Activo As Boolean
    ' Carta Porte SAT (datos vehiculares)
    Property ConfigVehicularClave As String
    Property PermisoSctTipo As String
    Property PermisoSctNumero As String
    Property PesoBrutoVehicular As Decimal
    Property AplicaCartaPorte As Boolean
    Property NumeroSerie As String
    Property Uso As String
    Property Propietario As String
    Property SinPlaca As Boolean
End Class

Public Class StringResponseDTO
    ''' <summary>
    ''' Wraps a single string so a response can carry it as an object with one named property.
    ''' </summary>
    Property Valor As String
End Class
