Imports Npgsql

''' <summary>
''' PresentacionesPos — variantes de la MISMA mercancia.
'''
''' Una 'presentacion' NO es un articulo distinto: es el mismo producto
''' empacado distinto (bulto 25kg, pieza, saco). Este modulo provee las
''' helpers de UI/POS.
''' </summary>
Public Module PresentacionesPos

    ''' <summary>Devuelve los joins del recorrido de unidades y precios para
    ''' un alias de articulo dado. Compartido por dashboard y RPCPOS para
    ''' mantener el SQL de pricing sincronizado sin triplicar boilerplate.</summary>
    Public Function SqlJoinsUnidades(ByVal articulo As String) As String
        ' The alias is pasted into all sixteen placeholders, so it must be a cat_articulos alias
        ' of the outer query. Every Sql* member below reads the pu, pu_ub, pu_ua, pu_hk and pu_up
        ' names these joins define. A factor of NULL or 0 counts as 1. pu_hk takes the base unit
        ' of a factor-1 sibling, active first, then lowest id. Without such a sibling, the weight
        ' unit of the product base is the reference. An article is a presentation only when its
        ' factor is not 1 and its base unit differs, case-insensitively, from that reference.
        ' es_presentacion also needs a reference unit to exist, while tiene_alterna and pf_real
        ' fall back to 'Kg' when there is none. tiene_alterna requires fc > 0.
        Return String.Format("
LEFT JOIN cat_unidades_medida pu_ub ON pu_ub.id = {0}.unidad_base_id
LEFT JOIN cat_unidades_medida pu_ua ON pu_ua.id = {1}.unidad_alterna_id
LEFT JOIN cat_productos_base pu_pb ON pu_pb.id = {2}.producto_base_id
LEFT JOIN cat_unidades_medida pu_up ON pu_up.id = pu_pb.unidad_peso_id
LEFT JOIN LATERAL (SELECT ubh.codigo unidad FROM cat_articulos h JOIN cat_unidades_medida ubh ON ubh.id = h.unidad_base_id
                   WHERE h.producto_base_id = {3}.producto_base_id AND COALESCE(NULLIF(h.presentacion_factor, 0), 1) = 1
                   ORDER BY h.activo DESC, h.id LIMIT 1) pu_hk ON {4}.producto_base_id IS NOT NULL
LEFT JOIN LATERAL (SELECT
    (COALESCE(NULLIF({5}.presentacion_factor, 0), 1) <> 1 AND COALESCE(pu_hk.unidad, pu_up.codigo) IS NOT NULL
      AND UPPER(COALESCE(pu_ub.codigo, '')) IS DISTINCT FROM UPPER(COALESCE(pu_hk.unidad, pu_up.codigo))) es_presentacion,
    (NOT (COALESCE(NULLIF({6}.presentacion_factor, 0), 1) <> 1
          AND UPPER(COALESCE(pu_ub.codigo, '')) IS DISTINCT FROM UPPER(COALESCE(pu_hk.unidad, pu_up.codigo, 'Kg')))
      AND {7}.unidad_alterna_id IS NOT NULL
      AND {8}.unidad_alterna_id <> {9}.unidad_base_id AND COALESCE({10}.factor_conversion, 0) > 0
      AND {11}.factor_conversion <> 1) tiene_alterna,
    {12}.presentacion_factor pf, {13}.factor_conversion fc,
    (CASE WHEN COALESCE(NULLIF({14}.presentacion_factor, 0), 1) <> 1
           AND UPPER(COALESCE(pu_ub.codigo, '')) IS DISTINCT FROM UPPER(COALESCE(pu_hk.unidad, pu_up.codigo, 'Kg'))
          THEN {15}.presentacion_factor ELSE 1 END) pf_real) pu ON true",
          articulo, articulo, articulo, articulo, articulo,
          articulo, articulo, articulo, articulo, articulo,
          articulo, articulo, articulo, articulo, articulo,
          articulo)
    End Function

    ''' <summary>Texto legible del factor (8 en vez de 8.000).</summary>
    Private Function TextoFactor(ByVal columna As String) As String
        ' Rounds to 3 decimals, then trims zeros and the dot: 8.000 gives '8', 2.500 gives '2.5'.
        Return "TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM ROUND(" & columna & ", 3)::text))"
    End Function

    ''' <summary>Cantidad real en UNIDAD BASE para una cantidad vendida en la
    ''' presentacion del articulo. <paramref name="cantBase"/> es la cantidad
    ''' en la unidad que el POS teclea (PU/precio explicito), NO en presentacion.
    ''' Wrappea con (CASE WHEN es_presentacion THEN pf ELSE 1 END) para entrada
    ''' en presentacion pagada por unidad base.
    ''' Centralizada para evitar que dashboard y RPCPOS desplieguen fórmulas
    ''' distintas silenciosamente.</summary>
    Public Function SqlCantidadReal(ByVal cantBase As String) As String
        ' Needs the pu join from SqlJoinsUnidades in the same query. On a presentation with pf 5,
        ' 3 gives 15. Otherwise the quantity passes through unchanged, rounded to 6 decimals.
        Return String.Format("ROUND(({0}) * (CASE WHEN pu.es_presentacion THEN pu.pf ELSE 1 END), 6)", cantBase)
    End Function

    ''' <summary>Unidad real textual (de presentacion si aplica, base o alterna
    ''' segun configuracion del articulo). Devuelve un EXPRESION SQL valido
    ''' sin parametros, apto para inyectar directamente en SELECTs.</summary>
    Public ReadOnly Property SqlUnidadReal As String
        Get
            ' Needs the SqlJoinsUnidades joins. For a presentation it reports the reference unit
            ' (factor-1 sibling, else weight unit), not the article's own base unit.
            Return "(CASE WHEN pu.es_presentacion THEN COALESCE(pu_hk.unidad, pu_up.codigo) ELSE COALESCE(pu_ub.codigo, '') END)"
        End Get
    End Property

    ''' <summary>Columna textual para la cantidad en unidad secundaria (alterna o
    ''' presentacion). En presentacion devuelve la cantidad redondeada; en
    ''' alterna, la cantidad dividida entre el factor de conversion.
    ''' Null si no hay unidad secundaria relevante.</summary>
    Public Function SqlCantidadSecundaria(ByVal cantBase As String) As String
        ' The division only runs under tiene_alterna, which requires fc > 0. Example: 24 with fc
        ' 12 gives 2. Returns NULL when neither branch applies.
        Return String.Format("(CASE WHEN pu.es_presentacion THEN ROUND({0}, 6) WHEN pu.tiene_alterna THEN ROUND(({1}) / pu.fc, 6) END)", cantBase, cantBase)
    End Function

    ''' <summary>Texto de la unidad secundaria asociada a la vista (ej: 'Cja x8',
    ''' 'Saco x5', o vacio si no hay).</summary>
    Public ReadOnly Property SqlUnidadSecundaria As String
        Get
            ' Unit code and factor text are joined with ' x': 'Cja' and 8.000 give 'Cja x8'.
            ' A NULL unit code makes the whole branch NULL rather than ''.
            Return "(CASE WHEN pu.es_presentacion THEN pu_ub.codigo || ' x' || " & TextoFactor("pu.pf") & " WHEN pu.tiene_alterna THEN pu_ua.codigo || ' x' || " & TextoFactor("pu.fc") & " ELSE '' END)"
        End Get
    End Property

    ''' <summary>
    ''' Convierte una cantidad vendida (expresada en el codigo de
    ''' <paramref name="articuloId"/>) a su unidad de peso fisica, segun su
    ''' presentacion. Ej: 3 Boteyas x 5kg -> 15.
    ''' La cantidad se da en presentaciones PAGADAS por unidad base
    ''' (convencion del pricing RPCPOS/Dashboard), no en unidad alterna.
    ''' </summary>
    Public Function ACantidadPeso(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer, ByVal cantidad As Decimal) As Decimal
        ' Usa la transaccion del caller para no abrir una 2da.
        Dim factor As Decimal? = ObtenerFactor(cn, tx, articuloId)
        ' ObtenerFactor returns Nothing for factor 1, and FactorReal never returns 0 or less. So
        ' only real presentation factors multiply: 3 x 5 = 15.
        If factor IsNot Nothing AndAlso factor.Value > 0 Then Return cantidad * factor.Value
        Return cantidad
    End Function

    ''' <summary>Inversa de ACantidadPeso: convierte una cantidad en peso
    ''' a cantidad en la presentacion del articulo
    ''' (ej. 16 kg / factor 5 -> 3.2).</summary>
    Public Function DeCantidadPeso(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer, ByVal peso As Decimal) As Decimal
        Dim factor As Decimal? = ObtenerFactor(cn, tx, articuloId)
        ' Same guard as ACantidadPeso, so the division never meets zero: 16 / 5 = 3.2.
        If factor IsNot Nothing AndAlso factor.Value > 0 Then Return peso / factor.Value
        Return peso
    End Function

    ''' <summary>
    ''' Factor real de un item, clasificado por UNIDAD BASE: si el articulo es
    ''' una presentacion (factor distinto de 1 y unidad base distinta de la del
    ''' producto base), el factor real es presentacion_factor; si no, 1.
    ''' Usado uniformemente en ventas, cotizaciones, recepcion y cierre.
    ''' </summary>
    Public Function FactorReal(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer) As Decimal
        Using _com As New NpgsqlCommand("SELECT pu.pf_real FROM cat_articulos a " & SqlJoinsUnidades("a") & " WHERE a.id=@id", cn, tx)
            _com.Parameters.AddWithValue("@id", articuloId)
            Dim _o = _com.ExecuteScalar()
            ' ExecuteScalar gives Nothing when the id does not exist. Both that and NULL fall back
            ' to 1.
            If _o Is Nothing OrElse IsDBNull(_o) Then Return 1D
            Dim _f As Decimal = Convert.ToDecimal(_o)
            ' A negative presentacion_factor passes the SQL test because it is not 1, so it is
            ' clamped to 1 here.
            Return If(_f <= 0, 1D, _f)
        End Using
    End Function

    ''' <summary>
    ''' Nothing means no conversion, factor 1. Any returned value is greater than 0.
    ''' </summary>
    Public Function ObtenerFactor(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer) As Decimal?
        Dim _f As Decimal = FactorReal(cn, tx, articuloId)
        ' 1 = sin conversion: no hay presentacion
        If _f = 1D Then Return Nothing
        Return _f
    End Function

#Region "Consultas para RPCPOS y dashboard"

    ''' <summary>Presentacion del articulo y su producto base (id, codigo,
    ''' descripcion, unidad base, presentacion, factor, origen, unidad de peso).</summary>
    Public Function ObtenerPresentacionArticulo(ByVal articuloId As Integer) As DataTable
        Dim _dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT a.id articulo_id, a.codigo, a.descripcion,
COALESCE(ub.codigo,'') unidad_base, COALESCE(a.presentacion_codigo,'') presentacion,
a.presentacion_factor, COALESCE(a.presentacion_origen,'') origen,
COALESCE(pb.codigo,'') producto_base, COALESCE(pb.descripcion,'') producto_base_desc,
COALESCE(up.codigo,'') unidad_peso, COALESCE(a.producto_base_id,0) producto_base_id
FROM cat_articulos a
LEFT JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id
LEFT JOIN cat_productos_base pb ON pb.id=a.producto_base_id
LEFT JOIN cat_unidades_medida up ON up.id=pb.unidad_peso_id
WHERE a.id=@id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", articuloId)
                da.Fill(_dt)
            End Using
        End Using
        ' Empty table when the id does not exist. producto_base_id 0 means no product base.
        ' presentacion_factor is returned raw and may be NULL or 0.
        Return _dt
    End Function

    ''' <summary>Mercancia compartida (mismo producto base), existencia y peso
    ''' equivalente de cada hermano, por almacen si se indica.</summary>
    Public Function ObtenerHermanos(ByVal articuloId As Integer, Optional ByVal almacenId As Integer? = Nothing) As DataTable
        Dim _dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' equivale_en_peso uses the raw presentacion_factor, NULL as 1, not pf_real: 4 sacks x
            ' 25 gives 100. Inactive siblings are excluded, even the requested article itself.
            ' Without a product base there are no rows.
            Dim _sql As String = "SELECT h.id articulo_id, h.codigo, h.descripcion,
COALESCE(u.codigo,'') unidad_base, COALESCE(h.presentacion_codigo,'') presentacion,
h.presentacion_factor factor,
COALESCE(SUM(e.existencia),0) existencia,
ROUND(COALESCE(SUM(e.existencia),0) * COALESCE(h.presentacion_factor,1), 3) equivale_en_peso,
CASE WHEN h.id=@id THEN 'Si' ELSE '' END es_el_actual
FROM cat_articulos a
INNER JOIN cat_articulos h ON h.producto_base_id = a.producto_base_id AND h.activo=true
LEFT JOIN cat_unidades_medida u ON u.id=h.unidad_base_id
LEFT JOIN cat_existencias_articulo e ON e.articulo_id=h.id"
            ' The warehouse condition goes into the ON clause of the stock LEFT JOIN, before WHERE
            ' is appended. That way siblings with no stock in that warehouse still appear with
            ' existencia 0 instead of being dropped.
            If almacenId IsNot Nothing Then _sql &= " AND e.almacen_id=@alm"
            _sql &= " WHERE a.id=@id AND a.producto_base_id IS NOT NULL
GROUP BY h.id, h.codigo, h.descripcion, u.codigo, h.presentacion_codigo, h.presentacion_factor
ORDER BY h.presentacion_factor, h.codigo"
            Using da As New NpgsqlDataAdapter(_sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@id", articuloId)
                If almacenId IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(_dt)
            End Using
        End Using
        Return _dt
    End Function

#End Region

#Region "Presentaciones de venta (opciones para el screener del POS)"

    Public Class PresentacionesDeVentaDTO
        Public Property Aplica As Boolean
        Public Property ProductoBaseId As Integer?
        Public Property ProductoBase As String = ""
        Public Property Opciones As New List(Of OpcionPresentacionDTO)
        Public Property DisponibleEnBase As Decimal
        ''' <summary>True si el producto base tiene VARIOS articulos con el
        ''' factor base (ej. 'Arroz Kg' y 'Arroz IMP.').</summary>
        Public Property BaseAmbigua As Boolean
    End Class

    Public Class OpcionPresentacionDTO
        Public Property ArticuloId As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Presentacion As String = ""
        Public Property Factor As Decimal = 1
        Public Property Existencia As Decimal
        Public Property EsBase As Boolean
        Public Property Precio As Decimal
    End Class

    ''' <summary>Opciones de presentacion que el POS ofrece al vender
    ''' <paramref name="articuloId"/>: todos los articulos activos del mismo
    ''' producto base, con su existencia, factor y precio. Si hay menos de dos
    ''' hermanos con presentacion >1, se devuelve un resultado vacio con
    ''' Aplica=False y el cobro es exactamente el de siempre. Si aplica, se
    ''' informa la existencia disponible total (peso equivalente).</summary>
    Public Function ObtenerOpcionesDeVenta(ByVal articuloId As Integer, Optional ByVal almacenId As Integer? = Nothing) As PresentacionesDeVentaDTO
        Dim _r As New PresentacionesDeVentaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim _sql As String = "SELECT h.id, h.codigo,
COALESCE(NULLIF(TRIM(h.nombre_corto),''), h.descripcion) nombre,
COALESCE(h.presentacion_codigo,'') presentacion,
COALESCE(h.presentacion_factor,1) factor,
COALESCE(SUM(e.existencia),0) existencia,
" & PreciosPos.SqlPrecioPublicoTile("h", "") & " precio,
a.producto_base_id, COALESCE(pb.descripcion,'') base_desc
FROM cat_articulos a
INNER JOIN cat_articulos h ON h.producto_base_id = a.producto_base_id AND h.activo=true
LEFT JOIN cat_productos_base pb ON pb.id = a.producto_base_id
LEFT JOIN cat_existencias_articulo e ON e.articulo_id = h.id"
            ' Same ON-clause placement as in ObtenerHermanos: options with no stock in the
            ' warehouse stay listed with 0.
            If almacenId IsNot Nothing Then _sql &= " AND e.almacen_id=@alm"
            _sql &= " WHERE a.id=@id AND a.producto_base_id IS NOT NULL
GROUP BY h.id, h.codigo, h.nombre_corto, h.descripcion, h.presentacion_codigo, h.presentacion_factor, a.producto_base_id, pb.descripcion
ORDER BY COALESCE(h.presentacion_factor,1), h.codigo"
            Using cm As New NpgsqlCommand(_sql, cn)
                cm.Parameters.AddWithValue("@id", articuloId)
                If almacenId IsNot Nothing Then cm.Parameters.AddWithValue("@alm", almacenId.Value)
                Using _dr = cm.ExecuteReader
                    While _dr.Read
                        ' The SQL already turns a NULL factor into 1. A factor of 0 becomes 1
                        ' here, and any factor up to 1 counts as base.
                        Dim _f As Decimal = _dr.GetDecimal(4)
                        _r.Opciones.Add(New OpcionPresentacionDTO With {
                            .ArticuloId = _dr.GetInt32(0), .Codigo = _dr.GetString(1),
                            .Nombre = _dr.GetString(2), .Presentacion = _dr.GetString(3),
                            .Factor = If(_f > 0, _f, 1D), .Existencia = _dr.GetDecimal(5),
                            .Precio = _dr.GetDecimal(6), .EsBase = _f <= 1})
                        ' Every row carries the same producto_base_id, never NULL because of the
                        ' WHERE, so the last row sets the same value as the first.
                        _r.ProductoBaseId = _dr.GetInt32(7)
                        _r.ProductoBase = _dr.GetString(8)
                    End While
                End Using
            End Using
        End Using
        ' With fewer than two non-base options a fresh DTO is returned, dropping everything read:
        ' Aplica False, no options, ProductoBaseId Nothing.
        If _r.Opciones.Where(Function(o) Not o.EsBase).Count < 2 Then Return New PresentacionesDeVentaDTO
        _r.Aplica = True
        ' True when more than one active article has a factor of 1 or less.
        _r.BaseAmbigua = _r.Opciones.Where(Function(o) o.EsBase).Count > 1
        ' Total stock in base weight: 10 sacks x 25 plus 30 at factor 1 gives 280.
        _r.DisponibleEnBase = _r.Opciones.Sum(Function(o) o.Existencia * o.Factor)
        Return _r
    End Function

#End Region

#Region "Consulta para el dashboard"

    ''' <summary>Existencia consolidada por producto (todas sus presentaciones).</summary>
    Public Function ObtenerExistenciaConsolidada(Optional ByVal almacenId As Integer? = Nothing, Optional ByVal filtro As String = "",
                                                 Optional ByVal soloConVariasPresentaciones As Boolean = False) As DataTable
        Dim _dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' The value term multiplies and divides by the same factor, so it reduces to
            ' existencia times costo_promedio: 4 x 25 x 500 / 25 = 2000. A factor of 0 makes that
            ' row's term NULL, and SUM skips it. detalle lists every active article of the product
            ' and ignores the warehouse filter.
            Dim _sql As String = "SELECT pb.codigo producto, pb.descripcion,
COALESCE(up.codigo,'') unidad_peso,
COUNT(DISTINCT a.id) presentaciones,
(SELECT string_agg(CONCAT(COALESCE(d.presentacion_codigo,'?'),' x',TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM COALESCE(d.presentacion_factor,1)::text))), ', ' ORDER BY d.presentacion_factor)
   FROM cat_articulos d WHERE d.producto_base_id = pb.id AND d.activo = true) detalle,
ROUND(SUM(COALESCE(e.existencia,0) * COALESCE(a.presentacion_factor,1)), 3) existencia_en_peso,
ROUND(SUM(COALESCE(e.existencia,0) * COALESCE(a.presentacion_factor,1) * COALESCE(a.costo_promedio,0) / NULLIF(COALESCE(a.presentacion_factor,1),0)), 2) valor
FROM cat_productos_base pb
INNER JOIN cat_articulos a ON a.producto_base_id=pb.id AND a.activo=true
LEFT JOIN cat_unidades_medida up ON up.id=pb.unidad_peso_id
LEFT JOIN cat_existencias_articulo e ON e.articulo_id=a.id"
            ' Appended to the stock join before WHERE, so products with no stock in the warehouse
            ' still show 0.
            If almacenId IsNot Nothing Then _sql &= " AND e.almacen_id=@alm"
            _sql &= " WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("pb.empresa_id", False)
            ' Matches the description ignoring accents and case, but matches the code
            ' case-sensitively. Both use the same %text% parameter.
            If Not String.IsNullOrWhiteSpace(filtro) Then _sql &= " AND (sin_acentos(pb.descripcion::text) ILIKE sin_acentos(@f) OR pb.codigo LIKE @f)"
            _sql &= " GROUP BY pb.id, pb.codigo, pb.descripcion, up.codigo"
            ' Counts active articles of the product, not distinct factors.
            If soloConVariasPresentaciones Then _sql &= " HAVING COUNT(DISTINCT a.id) > 1"
            ' Results are capped at 1000 products.
            _sql &= " ORDER BY pb.descripcion LIMIT 1000"
            Using da As New NpgsqlDataAdapter(_sql, cn)
                If almacenId IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                If Not String.IsNullOrWhiteSpace(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim & "%")
                da.Fill(_dt)
            End Using
        End Using
        Return _dt
    End Function

#End Region

#Region "Edicion simple de una presentacion"

    ''' <summary>Guarda/corrige el factor (y la presentacion) de un articulo.
    ''' Es manual: marca origen MANUAL.</summary>
    Public Sub GuardarPresentacion(ByVal articuloId As Integer, ByVal presentacionCodigo As String, ByVal factor As Decimal?, ByVal usuarioId As Integer)
        ' A NULL factor is accepted and clears the factor. The joins then treat the article as
        ' factor 1, and the diagnostics list it as 'SIN factor'.
        If factor IsNot Nothing AndAlso factor.Value <= 0 Then
            Throw New InvalidOperationException("El factor tiene que ser mayor que cero: es cuantos kilos (o la unidad de peso) contiene una presentacion.")
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cm As New NpgsqlCommand("UPDATE cat_articulos SET presentacion_codigo=@cod, presentacion_factor=@fac, presentacion_origen='MANUAL' WHERE id=@id", cn)
                ' A blank code is stored as NULL; any other code is trimmed.
                cm.Parameters.AddWithValue("@cod", If(Not String.IsNullOrWhiteSpace(presentacionCodigo), DirectCast(presentacionCodigo.Trim, Object), DBNull.Value))
                cm.Parameters.AddWithValue("@fac", If(factor.HasValue, DirectCast(factor.Value, Object), DBNull.Value))
                cm.Parameters.AddWithValue("@id", articuloId)
                ' When no row matches, this throws before the log entry, so nothing is logged.
                If cm.ExecuteNonQuery = 0 Then Throw New InvalidOperationException("Articulo no encontrado.")
            End Using
        End Using
        ' Logged after the connection is closed, outside the update. It records the untrimmed
        ' code, and the factor in the current culture's number format.
        Bitacora.RegistrarBitacora("PRESENTACION_ARTICULO", "cat_articulos", articuloId, "Presentacion " & If(presentacionCodigo, "(ninguna)") & ", factor " & If(factor.HasValue, factor.Value.ToString, "(ninguno)"))
    End Sub

#End Region

#Region "Diagnostico de presentaciones"

    ''' <summary>Resumen: cuantos articulos activos (de la empresa en curso) hay
    ''' con producto base, sin producto base, con factor o sin factor.</summary>
    Public Function ObtenerDiagnosticoPresentaciones() As DataTable
        Dim _dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' Cases are tested in order, so a missing product base wins over a missing factor. A
            ' factor of 0 counts as present and groups under its origin, or '?' when the origin is
            ' NULL.
            Using da As New NpgsqlDataAdapter("SELECT
CASE WHEN a.producto_base_id IS NULL THEN 'Sin producto base'
     WHEN a.presentacion_factor IS NULL THEN 'Con producto base, SIN factor'
     ELSE CONCAT('Factor ', COALESCE(a.presentacion_origen,'?')) END situacion,
COUNT(*) articulos,
COUNT(DISTINCT a.producto_base_id) productos_base
FROM cat_articulos a WHERE a.activo=true" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
GROUP BY situacion ORDER BY articulos DESC", cn)
                da.Fill(_dt)
            End Using
        End Using
        Return _dt
    End Function

#End Region

End Module
