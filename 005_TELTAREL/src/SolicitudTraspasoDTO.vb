''' <summary>
''' Línea de solicitud traslade lista para transferir
''' </summary>
Public Class LineaSolicitudRemotaDTO
    Public Property DetalleId As Long
    ''' <summary>
    ''' Nullable, so a line can be sent without a GUID, while DetalleId is always present.
    ''' </summary>
    Public Property DetalleUid As Guid?
    Public Property Renglon As Integer
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' Text properties start as empty strings rather than Nothing, unless a caller assigns Nothing.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    ''' <summary>
    ''' UnidadId and Factor are nullable, so a line may carry no unit or conversion factor.
    ''' </summary>
    Public Property UnidadId As Integer?
    Public Property Factor As Decimal?
    Public Property Cantidad As Decimal
    Public Property Referenciada As Decimal
End Class


''' <summary>
''' DTO para recepcionar solicitud traslade
''' </summary>
Public Class SolicitudTraspasoRemotaDTO
    Public Property DocumentoId As Long
    Public Property DocumentoUid As Guid?
    Public Property TipoDocumentoCodigo As String = ""

    ' Origen
    Public Property SucursalId As Integer
    Public Property SucursalNombre As String = ""

    ' Destino
    Public Property AlmacenId As Integer
    Public Property AlmacenNombre As String = ""

    Public Property Serie As String = ""
    Public Property Folio As Long
    Public Property Fecha As DateTime
    ''' <summary>
    ''' New instances start with Estatus ABIERTO and Rama MS unless the sender overwrites them.
    ''' </summary>
    Public Property Estatus As String = "ABIERTO"
    Public Property Rama As String = "MS"
    Public Property Observaciones As String = ""
    ''' <summary>
    ''' Starts as an empty list, so lines can be added right after construction.
    ''' </summary>
    Public Property Lineas As List(Of LineaSolicitudRemotaDTO) = New List(Of LineaSolicitudRemotaDTO)
End Class
