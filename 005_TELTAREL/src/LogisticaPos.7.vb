' Holds the data-transfer classes for shipment locations, shipment expenses and the maquila flow:
' material sent to a maquilador, the inputs it consumes, pending shipments, finished products
' received, maquilador settings and the reception result. They carry only properties and no
' behaviour. The one function reads the active company's RFC from tes_empresas, using the company
' id held in Sesion.
Imports Npgsql

Partial Public Module LogisticaPos

    Public Class UbicacionEmbarqueDTO
        Public Property TipoUbicacion As String
        Public Property Orden As Integer
        ''' <summary>
        ''' SucursalId and ClienteId are both nullable, so a location can carry either one, both or
        ''' neither.
        ''' </summary>
        Public Property SucursalId As Integer?
        Public Property ClienteId As Integer?
        Public Property Nombre As String
        Public Property Rfc As String
        Public Property CodigoPostal As String
        ''' <summary>
        ''' Nullable, so a location can carry no recorded distance instead of zero.
        ''' </summary>
        Public Property DistanciaRecorrida As Decimal?
    End Class

    Public Class GastoEmbarqueDTO
        Public Property Concepto As String
        Public Property ProveedorId As Integer?
        Public Property Importe As Decimal
        Public Property Observaciones As String
    End Class

    ''' <summary>
    ''' Opens and disposes its own connection for one parameterized scalar query, so it does not
    ''' join any transaction the caller may hold.
    ''' </summary>
    Public Function ObtenerRfcEmpresaActiva() As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT rfc FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                Dim o As Object = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no company row matches and DBNull when the rfc
                ' column is NULL. Both cases become an empty string, so callers see the same
                ' result for a missing company and a missing RFC.
                Return If(o Is Nothing OrElse IsDBNull(o), "", o.ToString())
            End Using
        End Using
    End Function

End Module

    ''' <summary>Línea de materia prima que un maquilador envía a producir.</summary>
    Public Class LineaMaterialMaquilaDTO
        Public Property ArticuloId As Integer
        Public Property Cantidad As Decimal
        Public Property UnidadId As Integer?
        Public Property ArticuloDestinoId As Integer
    End Class

    ''' <summary>Línea de BOM/insumo requerido para transformar la materia enviada.</summary>
    Public Class LineaConsumoMaquilaDTO
        Public Property InsumoArticuloId As Integer
        Public Property CodigoInsumo As String
        Public Property DescripcionInsumo As String
        Public Property UnidadId As Integer?
        Public Property CantidadTeorica As Decimal
        Public Property CantidadDeclarada As Decimal
        Public Property CantidadDisponible As Decimal
        Public Property CostoUnitario As Decimal
        Public Property ProductoArticuloId As Integer
        ''' <summary>
        ''' EnvioDetalleId and EnvioId use the same names as the keys in EnvioPendienteMaquilaDTO,
        ''' which lets a consumption line point back to the shipment row it draws from.
        ''' </summary>
        Public Property EnvioDetalleId As Integer
        Public Property EnvioId As Integer
    End Class

    ''' <summary>Materia prima enviada al maquilador y aun no consumida/recibida.</summary>
    Public Class EnvioPendienteMaquilaDTO
        Public Property EnvioDetalleId As Integer
        Public Property EnvioId As Integer
        Public Property Fecha As Date
        Public Property InsumoArticuloId As Integer
        Public Property CodigoInsumo As String
        Public Property DescripcionInsumo As String
        Public Property UnidadId As Integer?
        Public Property UnidadCodigo As String
        Public Property Enviado As Decimal
        Public Property Consumido As Decimal
        Public Property Pendiente As Decimal
        Public Property CantidadDisponible As Decimal
        Public Property CostoUnitario As Decimal
        Public Property ArticuloDestinoId As Integer
        Public Property DestinoDescripcion As String
    End Class

    ''' <summary>Producto terminado recibido por maquila.</summary>
    Public Class ProductoRecepcionMaquilaDTO
        Public Property ArticuloId As Integer
        Public Property Cantidad As Decimal
        Public Property UnidadId As Integer?
        Public Property CostoMaquilaUnitario As Decimal
        ''' <summary>
        ''' Initialized to an empty string, so Presentacion is never Nothing unless a caller assigns
        ''' Nothing explicitly.
        ''' </summary>
        Public Property Presentacion As String = ""
    End Class

    ''' <summary>Datos del maquilador para una recepcion.</summary>
    Public Class MaquiladorInfoDTO
        Public Property Id As Integer
        Public Property ProveedorId As Integer
        Public Property ProveedorNombre As String
        Public Property AlmacenId As Integer
        Public Property AlmacenNombre As String
        Public Property SucursalId As Integer
        Public Property CostoMaquilaDefault As Decimal
        Public Property UnidadCobroId As Integer?
        Public Property AplicaIva As Boolean
        Public Property ImpuestoId As Integer?
        Public Property TasaIva As Decimal
        ''' <summary>
        ''' Stored as a percentage value next to the fixed default cost and VAT settings of the
        ''' maquilador.
        ''' </summary>
        Public Property ToleranciaVariacionPct As Decimal
    End Class

    Public Class ResultadoRecepcionMaquilaDTO
        Public Property RecepcionId As Integer
        ''' <summary>
        ''' The three document ids are Long while RecepcionId is Integer, so they should not be
        ''' stored in Integer fields without a range check.
        ''' </summary>
        Public Property DocumentoConsumoId As Long
        Public Property DocumentoEntradaId As Long
        Public Property DocumentoCxpId As Long
        Public Property CostoMateriales As Decimal
        Public Property ImporteMaquila As Decimal
        Public Property ImporteIva As Decimal
        Public Property CostoUnitarioPt As Decimal
    End Class
