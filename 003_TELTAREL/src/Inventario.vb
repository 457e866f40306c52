' Request and response shapes for inventory operations such as warehouse transfers, movements,
' cancellations, presentation conversions, and per-article limits and locations, with no logic of
' their own. Document identifiers are Long, as in DocumentoIdResponseDTO, while articles,
' warehouses and users are identified by Integer.
Namespace TELTAREL

    Public Class RegistrarTraspasoAlmacenRequestDTO
        Public Property ArticuloId As Integer
        Public Property AlmacenOrigenId As Integer
        Public Property AlmacenDestinoId As Integer
        Public Property Cantidad As Decimal
        Public Property UsuarioId As Integer
        Public Property Concepto As String
        Public Property EnKg As Boolean
        ''' <summary>
        ''' Nullable, so the unit can be omitted; an Integer? defaults to Nothing, not zero.
        ''' </summary>
        Public Property UnidadId As Integer?
        ''' <summary>
        ''' A line list sits beside the single ArticuloId and Cantidad fields; as a reference type
        ''' it stays Nothing unless the sender fills it.
        ''' </summary>
        Public Property Lineas As List(Of LineaTraspasoAlmacenDTO)
    End Class

    Public Class RegistrarMovimientoRequestDTO
        Public Property TipoDocumentoCodigo As String
        Public Property SucursalId As Integer
        Public Property AlmacenId As Integer
        Public Property UsuarioId As Integer
        Public Property Lineas As List(Of LineaMovimientoInventarioDTO)
        Public Property Observaciones As String
        ''' <summary>
        ''' Long? lets a movement be registered with no CajaSesionId, left as Nothing.
        ''' </summary>
        Public Property CajaSesionId As Long?
        Public Property IntentoId As String
    End Class

    Public Class CancelarMovimientoRequestDTO
        ''' <summary>
        ''' Long, matching DocumentoIdResponseDTO.DocumentoId, so a returned id can be passed
        ''' straight back here without conversion.
        ''' </summary>
        Public Property DocumentoId As Long
        Public Property UsuarioId As Integer
        Public Property Motivo As String
    End Class

    Public Class DocumentoIdResponseDTO
        Public Property DocumentoId As Long
        Public Property OrdenRemota As String
        Public Property Mensaje As String
    End Class

    Public Class ConvertirPresentacionRequestDTO
        Public Property FuenteArticuloId As Integer
        Public Property AlmacenId As Integer
        Public Property CantidadBultos As Decimal
        Public Property UsuarioId As Integer
        Public Property Concepto As String
    End Class

    Public Class GuardarConversionRequestDTO
        Public Property ConsumidorArticuloId As Integer
        Public Property FuenteArticuloId As Integer
        Public Property FactorNominal As Decimal
        Public Property OrdenSurtido As Integer
        Public Property FactorExacto As Boolean
        Public Property Activo As Boolean
    End Class

    Public Class GuardarLimitesInventarioRequestDTO
        Public Property ArticuloId As Integer
        Public Property Lineas As List(Of LineaLimiteInventarioInfo)
    End Class

    Public Class GuardarUbicacionesRequestDTO
        Public Property ArticuloId As Integer
        Public Property Lineas As List(Of LineaUbicacionInfo)
    End Class

    Public Class FechaOpcionalResponseDTO
        ''' <summary>
        ''' Nullable, so the response can report that no date exists instead of carrying a
        ''' placeholder value.
        ''' </summary>
        Public Property Fecha As Date?
    End Class

    Public Class RecomponerExistenciaRequestDTO
        Public Property ArticuloId As Integer
        Public Property AlmacenId As Integer
        Public Property UsuarioId As Integer
        Public Property Motivo As String
    End Class

End Namespace
