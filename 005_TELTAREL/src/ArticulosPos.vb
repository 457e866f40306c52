' Reads and writes the article catalog in PostgreSQL for point-of-sale tiles, quick and exact
' searches, purchase and sale rows, the general catalog grid and the article editor. Each public
' function opens its own connection from ObtenerConexion and closes it on return. AmbitoDeAlmacen
' is the exception: it runs on the caller's open connection, so BuscarArticulos can resolve a
' scope while it builds its query. SQL is built by joining fixed text with fragments from
' FragmentoAmbito, FragmentoEstado, FragmentoTipoUnidad and helpers in other modules, and user
' input goes in as parameters. GuardarArticulo turns entered costs and prices into tax-free base
' amounts before storing them, and the catalog query turns them back into net amounts for display.
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' The module has no fields, so its functions can be called in any order. Shared state lives only
''' in the database and in whatever Sesion exposes.
''' </summary>
Module ArticulosPos

    ''' <summary>
    ''' Deriva el ámbito de venta/compra de un almacén desde su tipo: REFACCIONES⇒Taller,
    ''' MATERIA_PRIMA⇒Producción; el resto (TIENDA, BODEGA, SUCURSAL, TRANSITO) ⇒Venta.
    ''' </summary>
    Public Function AmbitoDeAlmacen(cn As NpgsqlConnection, almacenId As Integer) As String
        ' Runs on the caller's connection, which must already be open; this function neither opens
        ' nor closes it. The lookup is by id alone, with no company fragment.
        Using cmd As New NpgsqlCommand("SELECT tipo FROM cat_almacenes WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", almacenId)
            Dim t = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no warehouse has that id and DBNull when its tipo
            ' is NULL. Both come back as an empty string, which FragmentoAmbito treats as no scope
            ' filter.
            If t Is Nothing OrElse IsDBNull(t) Then Return ""
            ' Only REFACCIONES and MATERIA_PRIMA map to another scope; any other value, including
            ' an unrecognized one, lands on VENTA. Example: a BODEGA warehouse gives VENTA and a
            ' MATERIA_PRIMA one gives PRODUCCION.
            Select Case t.ToString()
                Case "REFACCIONES" : Return "TALLER"
                Case "MATERIA_PRIMA" : Return "PRODUCCION"
                Case Else : Return "VENTA"
            End Select
        End Using
    End Function

    ''' <summary>Cláusula SQL que limita los artículos a los visibles en un ámbito.</summary>
    Public Function FragmentoAmbito(ByVal aliasArticulo As String, ByVal ambito As String) As String
        ' A blank or Nothing scope returns an empty string, so callers can append the result
        ' without checking.
        If String.IsNullOrWhiteSpace(ambito) Then Return ""
        ' The article's line must list the scope as one element of its comma-separated ambitos.
        ' string_to_array does not trim, so 'VENTA,TALLER' matches TALLER but 'VENTA, TALLER' does
        ' not. An article with no line, or whose line id has no row, fails the EXISTS and drops
        ' out. The scope goes in as a quoted literal with single quotes removed, and aliasArticulo
        ' is pasted as written, so it must name the article table or alias of the outer query.
        Return $" AND EXISTS (SELECT 1 FROM cat_lineas_articulo la WHERE la.id={aliasArticulo}.linea_id " &
               $"AND '{ambito.Replace("'", "")}' = ANY(string_to_array(la.ambitos, ',')))"
    End Function

    ''' <summary>
    ''' Busqueda rapida de articulos por clave o descripcion. Si se indica almacen, las
    ''' existencias se consultan solo de ese almacen; si no, del global. La existencia
    ''' disponible descuenta el apartado.
    ''' </summary>
    ''' <remarks>
    ''' Sin ámbito indicado, el ámbito se resuelve por el almacén. En INVENTARIO se
    ''' exhibe todo el padrón sin filtrar por ámbito.
    ''' </remarks>
    Public Function BuscarArticulos(ByVal filtro As String, ByVal almacenId As Integer?,
    ByVal incluirInactivos As Boolean, ByVal ocultarSinExistencia As Boolean,
    Optional ByVal ambito As String = "", Optional ByVal paraCompra As Boolean = False) As DataTable
        ' Returns at most 200 rows, ordered by description. Matches past that are not returned, so
        ' callers narrow the filter rather than page.
        Dim dt As New DataTable
        ' The connection is opened before the scope is resolved because AmbitoDeAlmacen needs an
        ' open one.
        Using cn = ObtenerConexion()
            cn.Open()
            ' INVENTARIO no filtra por ámbito; sin ámbito se toma el del almacén.
            Dim amb As String = ambito
            ' INVENTARIO is recognized in any letter case and clears the scope entirely; any other
            ' explicit value is passed on as written. Example: 'inventario' gives no filter, while
            ' 'TALLER' keeps only articles whose line lists TALLER.
            Dim quitarAmbito As Boolean =
                String.Equals(amb, "INVENTARIO", StringComparison.OrdinalIgnoreCase)
            If quitarAmbito Then amb = ""
            ' The warehouse fills the scope only when none was given. Example: no scope and
            ' warehouse 3 of type REFACCIONES gives TALLER. No scope and no warehouse leaves the
            ' list unfiltered, and so does a warehouse id that does not exist.
            If Not quitarAmbito AndAlso String.IsNullOrWhiteSpace(amb) AndAlso almacenId.HasValue Then
                amb = AmbitoDeAlmacen(cn, almacenId.Value)
            End If
            ' This fragment is repeated in every stock subquery of the SELECT below: existencia,
            ' equivale_kg, minimo, punto_reorden, maximo and en_cero. With a warehouse they sum
            ' that warehouse's rows; without one they sum every warehouse of the article.
            ' Available stock is existencia minus apartado. equivale_kg multiplies it by
            ' presentacion_factor only when the factor is not 1 and a presentation code exists, so
            ' 4 available at factor 25 gives 100. The alternate-unit columns are filled only for a
            ' unit that differs from the base unit and has a positive factor.
            Dim cteAlm As String = If(almacenId.HasValue, " AND e.almacen_id=@alm", "")
            ' Además del precio público, traemos los mínimos de existencia: de eso
            ' deriva existencia baja / agotado en el mapa de existencias.
            Dim sql As String = "SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, " &
PreciosPos.SqlPrecioPublicoTile("a", If(almacenId.HasValue, "@alm", "")) & " precio_venta1," & vbLf &
"COALESCE(CASE WHEN COALESCE(a.presentacion_factor,1) <> 1 THEN NULLIF(a.presentacion_codigo,'') END, (SELECT um.codigo FROM cat_unidades_medida um WHERE um.id = a.unidad_base_id), '') unidad," & vbLf &
"COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) existencia," & vbLf &
"CASE WHEN COALESCE(a.presentacion_factor,1) <> 1 AND NULLIF(a.presentacion_codigo,'') IS NOT NULL THEN a.presentacion_factor END presentacion_factor," & vbLf &
"CASE WHEN COALESCE(a.presentacion_factor,1) = 1 OR NULLIF(a.presentacion_codigo,'') IS NULL THEN NULL ELSE COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) * a.presentacion_factor END equivale_kg," & vbLf &
"CASE WHEN a.unidad_alterna_id IS NOT NULL AND COALESCE(a.factor_conversion,0) > 0 AND a.unidad_alterna_id <> a.unidad_base_id THEN a.unidad_alterna_id END unidad_alterna_id," & vbLf &
"CASE WHEN a.unidad_alterna_id IS NOT NULL AND COALESCE(a.factor_conversion,0) > 0 AND a.unidad_alterna_id <> a.unidad_base_id THEN (SELECT um.codigo FROM cat_unidades_medida um WHERE um.id = a.unidad_alterna_id) END unidad_alterna," & vbLf &
"CASE WHEN a.unidad_alterna_id IS NOT NULL AND COALESCE(a.factor_conversion,0) > 0 AND a.unidad_alterna_id <> a.unidad_base_id THEN a.factor_conversion END factor_alterna," & vbLf &
"COALESCE((SELECT SUM(e.minimo) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) minimo," & vbLf &
"COALESCE((SELECT SUM(e.punto_reorden) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) punto_reorden," & vbLf &
"COALESCE((SELECT SUM(e.maximo) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) maximo," & vbLf &
"(a.tipo_producto NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') AND COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & cteAlm & "), 0) <= 0) en_cero" & vbLf &
"FROM cat_articulos a" & vbLf &
"WHERE " & If(incluirInactivos, "1=1",
If(paraCompra, DiagnosticoImpuestosPos.SqlVisibleEnCompra("a"), "a.activo = true")) & " AND (a.codigo::text ILIKE @f OR sin_acentos(a.descripcion::text) ILIKE sin_acentos(@f) OR a.codigo_barras::text ILIKE @f" & vbLf &
"   OR EXISTS (SELECT 1 FROM cat_articulo_codigos_barras cb WHERE cb.articulo_id = a.id AND cb.codigo_barras::text ILIKE @f))" &
If(ocultarSinExistencia AndAlso almacenId.HasValue, " AND (a.tipo_producto IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') OR COALESCE((SELECT SUM(e2.existencia - e2.apartado) FROM cat_existencias_articulo e2 WHERE e2.articulo_id = a.id AND e2.almacen_id=@alm), 0) > 0)", "") &
FragmentoAmbito("a", amb) &
Sesion.FragmentoFiltroEmpresa("a.empresa_id", permitirNulo:=False) & vbLf &
"ORDER BY a.descripcion" & vbLf & "LIMIT 200"
            ' Inactive articles are included only when incluirInactivos is set; otherwise
            ' paraCompra swaps the plain activo test for the DiagnosticoImpuestosPos visibility
            ' fragment. The text matches the code, the accent-stripped description, the main
            ' barcode or any extra barcode. Hiding out-of-stock rows needs a warehouse. SERVICIO,
            ' NO_INVENTARIABLE, KIT and FABRICACION always pass that test, because they are not
            ' judged by stock.
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' The filter is wrapped in % so it matches anywhere, and a % or _ typed by the
                ' user acts as a wildcard. A Nothing filter concatenates as empty and gives '%%',
                ' which matches every non-null value.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                ' @alm is bound only when a warehouse is given. Every @alm reference in the text,
                ' including the one passed to SqlPrecioPublicoTile, is conditional in the same
                ' way, so the two must change together.
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Lee cat_articulo_codigos_barras: si el código tiene una unidad asociada, devuelve esa
    ''' unidad y su cantidad en unidad base (pack). Si no, devuelve Nothing y la
    ''' cantidad implícita 1.
    ''' </summary>
    Public Function ObtenerUnidadPorCodigoBarras(
    ByVal articuloId As Integer, ByVal codigoBarras As String) As (UnidadId As Integer?, Cantidad As Decimal)
        Using cn = ObtenerConexion()
            cn.Open()
            ' The barcode is compared as citext, so letter case is ignored, and it must belong to
            ' this article. If several rows match, LIMIT 1 with no ORDER BY takes whichever row
            ' the server returns first.
            Using cmd As New NpgsqlCommand(
    "SELECT unidad_id, cantidad_unidad_base FROM cat_articulo_codigos_barras " &
    "WHERE articulo_id=@a AND codigo_barras=@cb::citext LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@cb", codigoBarras)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        ' A barcode row with no unit yields a Nothing unit but still returns its
                        ' stored quantity.
                        Dim u As Integer? = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                        Return (u, rd.GetDecimal(1))
                    End If
                End Using
            End Using
        End Using
        ' When no row matches, for example a code not listed in this table, the result is a
        ' Nothing unit and quantity 1, so the caller counts one base unit per scan.
        Return (Nothing, 1D)
    End Function

    ''' <summary>Costo ultimo del articulo y si lleva vida util.</summary>
    Public Function ObtenerResumenCosto(ByVal articuloId As Integer) As ArticuloResumenDTO
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT costo_ultimo, tiene_vida_util FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd = cmd.ExecuteReader()
                    ' An unknown id returns a default-constructed DTO instead of Nothing, so a
                    ' missing article looks like one holding the DTO's default values. The lookup
                    ' is by id alone, without the company fragment.
                    If Not rd.Read() Then Return New ArticuloResumenDTO()
                    ' costo_ultimo is read as stored, with no tax conversion; a NULL
                    ' tiene_vida_util reads as False.
                    Return New ArticuloResumenDTO() With {
                        .CostoUltimo = rd.GetDecimal(0),
                        .TieneVidaUtil = Not rd.IsDBNull(1) AndAlso Convert.ToBoolean(rd.GetValue(1))
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Filtro de estado del articulo para el catalogo general:
    ''' ACTIVOS exige activo, INACTIVOS lo excluye; TODOS no filtra.</summary>
    Private Function FragmentoEstado(ByVal estado As String) As String
        Select Case (If(estado, "")).Trim().ToUpperInvariant()
            Case "ACTIVOS" : Return " AND a.activo = true"
            Case "INACTIVOS" : Return " AND a.activo = false"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Consulta para el formato catalogo general de articulos: precios por lista
    ''' (pivote), existencia del almacen/sucursal y filtros opcionales.
    ''' </summary>
    ''' <param name="tipoUnidad">SIMPLE = sin venta alterna ni familia PRESENTA;
    ''' ALTERNA = con venta alterna o familia PRESENTA; PRESENTA = articulos de una
    ''' familia PRESENTA (varios articulos de distinta presentacion que representan
    ''' un mismo bien base). Vacio/Nothing no filtra por tipo de unidad.</param>
    ''' <param name="estado">ACTIVOS = solo activos; INACTIVOS = solo inactivos;
    ''' Vacio/Nothing o TODOS = ambos.</param>
    ''' <param name="tamanoPagina">Si es mayor a cero, el catalogo se pagina a
    ''' nivel de base de datos (LIMIT/OFFSET). Cero o negativo devuelve todos los
    ''' resultados.</param>
    Public Function ObtenerCatalogoGeneral(ByVal filtro As String,
    ByVal lineaId As Integer?, ByVal soloBascula As Boolean,
    ByVal impuesto1Id As Integer?, ByVal impuesto2Id As Integer?,
    ByVal almacenId As Integer?, ByVal sucursalId As Integer?,
    ByVal soloExistencia As Boolean, Optional ByVal tipoUnidad As String = Nothing,
    Optional ByVal estado As String = Nothing,
    Optional ByVal pagina As Integer = 1, Optional ByVal tamanoPagina As Integer = 0,
    Optional ByVal soloBajoCosto As Boolean = False,
    Optional ByVal soloNoListosFacturar As Boolean = False,
    Optional ByVal soloListosFacturar As Boolean = False) As DataTable
        ' total_valor sums valor_inventario, which values stock at average cost, or at last cost
        ' when the average is 0 or NULL, converted to net. For example, 10 units at a net 12.345
        ' give 123.45. Both total columns are window functions evaluated before LIMIT and OFFSET,
        ' so every row of a page carries the count and value of the whole filtered set. An empty
        ' page returns no rows and so no totals.
        Dim dt As New DataTable
        ' Precio minimo por articulo (CTE precio_min): da precio_min_neto y el
        ' filtro SoloBajoCosto.
        Dim columnaPrecioMin As String = "pm.precio_min"
        ' existencias_tot sums raw existencia and does not subtract apartado, unlike
        ' BuscarArticulos. @almacen takes priority over @sucursal: warehouse 2 with branch 5 keeps
        ' only warehouse 2, branch 5 alone keeps the warehouses whose sucursal_id is 5, and both
        ' null sums every warehouse. Articles with no stock rows get a NULL existencia_alm. They
        ' sort last and fail the soloExistencia test.
        Using cn = ObtenerConexion()
            ' precio_min takes each article's lowest positive active range price across every list
            ' and branch, including inactive lists and the branch ranges that precios_piv skips.
            ' When prices tie, the server picks the row, and so also lista_min. bajo_costo
            ' compares that base price with the larger stored base cost: price 30, average 28 and
            ' last 32 give true. An article with no positive price gets NULL, which COALESCE turns
            ' into false.
            cn.Open()
            ' precios_piv takes each active list's price from its active range with the lowest
            ' limite_inferior, skipping branch-specific ranges. It numbers the lists by their rank among the
            ' company's active lists, ordered by orden and then id. Only ranks 1 to 5 become
            ' pr1..pr5. Example: active lists with (orden, id) of (1, 6), (2, 8) and (2, 7) get
            ' ranks 1, 3 and 2.
            Dim sql As String =
"WITH precios_piv AS (
  SELECT articulo_id,
         MAX(precio) FILTER (WHERE pos=1) pr1,
         MAX(precio) FILTER (WHERE pos=2) pr2,
         MAX(precio) FILTER (WHERE pos=3) pr3,
         MAX(precio) FILTER (WHERE pos=4) pr4,
         MAX(precio) FILTER (WHERE pos=5) pr5
  FROM (
    SELECT DISTINCT ON (r.articulo_id, r.lista_precio_id) r.articulo_id, r.lista_precio_id, r.precio,
           (SELECT COUNT(*) FROM cat_listas_precios l2 WHERE l2.empresa_id = lp.empresa_id AND l2.activo
              AND (l2.orden < lp.orden OR (l2.orden = lp.orden AND l2.id <= lp.id))) pos
    FROM cat_articulo_precios_rango r
    JOIN cat_listas_precios lp ON lp.id = r.lista_precio_id
    WHERE r.sucursal_id IS NULL AND r.activo AND lp.activo
    ORDER BY r.articulo_id, r.lista_precio_id, r.limite_inferior
  ) d
  GROUP BY articulo_id
),
existencias_tot AS (
  SELECT e.articulo_id, SUM(e.existencia) existencia_alm,
         SUM(e.minimo) minimo, SUM(e.punto_reorden) punto_reorden, SUM(e.maximo) maximo
  FROM cat_existencias_articulo e
  -- Los parametros van con tipo EXPLICITO (2026-08-02). Un parametro que solo
  -- aparece comparado contra NULL no le da a PostgreSQL de donde deducir su
  -- tipo, y la consulta muere con 42P08 (no se pudo determinar el tipo del
  -- parametro) justo cuando el filtro viene vacio, que es el caso mas comun.
  -- MySQL no preguntaba. Basta castear una aparicion por parametro: las demas
  -- quedan resueltas.
  WHERE (CAST(@almacen AS INTEGER) IS NULL OR e.almacen_id = @almacen)
    AND (@almacen IS NOT NULL OR CAST(@sucursal AS INTEGER) IS NULL OR e.almacen_id IN (SELECT id FROM cat_almacenes WHERE sucursal_id = @sucursal))
  GROUP BY e.articulo_id
),
precio_min AS (
  SELECT DISTINCT ON (r.articulo_id) r.articulo_id, r.precio precio_min, COALESCE(lp.nombre, '') lista_min
  FROM cat_articulo_precios_rango r
  LEFT JOIN cat_listas_precios lp ON lp.id = r.lista_precio_id
  WHERE r.activo = true AND r.precio > 0
  ORDER BY r.articulo_id, r.precio
),
" & ImpuestosPos.SqlCteFactores("impuesto_art") & ",
sat_cat AS (SELECT EXISTS (SELECT 1 FROM cat_sat_clave_prod_serv) hay_prod, EXISTS (SELECT 1 FROM cat_sat_clave_unidad) hay_uni)
SELECT q.*, COUNT(*) OVER () total_filas, SUM(q.valor_inventario) OVER () total_valor
FROM (
SELECT a.id, a.codigo, a.descripcion, a.nombre_corto, a.codigo_barras,
       l.descripcion linea, g.descripcion grupo, u.codigo unidad,
       -- LOS PRECIOS SE EXHIBEN NETOS (2026-09-21, regla del usuario: exhibe todo neto).
       --
       -- El costo se guarda NETO y el precio, con la convencion de signo de la tasa, viene con el
       -- impuesto DENTRO. Ponerlos lado a lado en la misma rejilla hacia que un articulo que
       -- PIERDE dinero se leyera como que gana: ALI PEDIGREE mostraba precio 36.00 contra costo
       -- 34.33 --parecia margen-- cuando su costo con IVA es 39.83 y la venta pierde 3.83 por kilo.
       -- El usuario lo reporto como: aparece abajo de costo pero no. No era un falso positivo,
       -- era que los dos numeros no eran comparables.
       --
       -- Precio y costo se GUARDAN sin impuestos y aqui se MUESTRAN netos, los
       -- dos con el mismo factor del motor (impuesto_art), asi que siguen siendo comparables; bajo_costo
       -- compara base contra base. Las listas van por su ORDEN en la empresa, no por id (Telteto: 6-10).
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(pp.pr1, 0)") & " precio1,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(pp.pr2, 0)") & " precio2,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(pp.pr3, 0)") & " precio3,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(pp.pr4, 0)") & " precio4,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(pp.pr5, 0)") & " precio5,
       ex.existencia_alm,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(a.costo_promedio,0)") & " costo_promedio,
       " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(a.costo_ultimo,0)") & " costo_ultimo, a.precio_compra_lista,
       -- Valor del inventario (2026-07-26, a peticion del usuario: falta valor
       -- inventario, ya tenemos costo y existencias. Se valua a COSTO PROMEDIO y
       -- solo cae al ultimo de compra si el promedio no existe: el promedio es lo
       -- que el sistema usa para costear las salidas, asi que valuar con
       -- otra cosa daria un total que no cuadra con lo que sale en el kardex.
       -- Se calcula aqui y no en el grid porque el pie tiene que poder sumarlo, y
       -- sumar en el cliente obligaria a recorrer todos los renglones a mano.
       ROUND(COALESCE(ex.existencia_alm,0) * " & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(NULLIF(a.costo_promedio,0), COALESCE(a.costo_ultimo,0))") & ", 2) valor_inventario,
       i1.codigo impuesto1, i2.codigo impuesto2,
       ROUND(" & ImpuestosPos.SqlNetoConFactor("ia", "COALESCE(" & columnaPrecioMin & ",0)") & ", 2) precio_min_neto,
       COALESCE(pm.lista_min, '') lista_min,

       COALESCE(" & columnaPrecioMin & " < GREATEST(COALESCE(a.costo_promedio,0), COALESCE(a.costo_ultimo,0)), false) bajo_costo,
       CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo, CASE WHEN a.usa_bascula=true THEN 'Si' ELSE 'No' END bascula,
       a.presentacion_codigo,
       NULLIF(TRIM(BOTH ' | ' FROM
         CASE WHEN a.presentacion_codigo IS NOT NULL AND u.codigo IS NOT NULL
                   AND upper(regexp_replace(a.presentacion_codigo, '[0-9.]+$', '')) <> upper(u.codigo::text)
              THEN 'La unidad base (' || u.codigo || ') no coincide con la presentacion (' || a.presentacion_codigo || ')'
              ELSE '' END
         || CASE WHEN EXISTS (
                   SELECT 1 FROM cat_articulos h
                   WHERE h.producto_base_id = a.producto_base_id AND h.id <> a.id
                     AND upper(regexp_replace(h.presentacion_codigo, '[0-9.]+$', ''))
                       = upper(regexp_replace(a.presentacion_codigo, '[0-9.]+$', ''))
                     AND h.presentacion_factor <> a.presentacion_factor)
                 THEN ' | El mismo producto tiene otro ' || upper(regexp_replace(a.presentacion_codigo, '[0-9.]+$', '')) || ' con peso distinto'
                 ELSE '' END
       ), '') motivo_revision,
       " & ArticuloFiscalPos.ExpresionFaltaFiscal("a") & " falta_fiscal,
       mr.nombre marca, pv.nombre proveedor, a.clave_proveedor, a.ubicacion_almacen,
       a.clave_prod_serv_sat clave_sat, a.clave_unidad_sat, a.objeto_impuesto,
       ex.minimo, ex.punto_reorden, ex.maximo, a.tipo_producto, a.peso, a.created_at::date fecha_alta
FROM cat_articulos a
LEFT JOIN cat_marcas mr ON mr.id = a.marca_id
LEFT JOIN cat_proveedores pv ON pv.id = a.proveedor_principal_id
LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id
LEFT JOIN cat_grupos_articulo g ON g.id = a.grupo_id
LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
LEFT JOIN cat_impuestos i1 ON i1.id = a.impuesto_id
LEFT JOIN cat_impuestos i2 ON i2.id = a.impuesto2_id
LEFT JOIN precios_piv pp ON pp.articulo_id = a.id
LEFT JOIN existencias_tot ex ON ex.articulo_id = a.id
LEFT JOIN precio_min pm ON pm.articulo_id = a.id
LEFT JOIN impuesto_art ia ON ia.articulo_id = a.id
CROSS JOIN sat_cat
WHERE (a.codigo::text ILIKE @f OR sin_acentos(a.descripcion::text) ILIKE sin_acentos(@f) OR a.codigo_barras::text ILIKE @f)" &
Sesion.FragmentoFiltroEmpresa("a.empresa_id", permitirNulo:=False) &
If(lineaId.HasValue, " AND a.linea_id = @linea", "") &
If(soloBascula, " AND a.usa_bascula = true", "") &
If(impuesto1Id.HasValue, " AND a.impuesto_id = @imp1", "") &
If(impuesto2Id.HasValue, " AND a.impuesto2_id = @imp2", "") &
FragmentoEstado(estado) &
FragmentoTipoUnidad(tipoUnidad) &
vbLf & ") q" & vbLf &
If(soloExistencia OrElse soloBajoCosto OrElse soloNoListosFacturar OrElse soloListosFacturar,
      "WHERE " & String.Join(" AND ", {If(soloExistencia, "q.existencia_alm > 0", Nothing),
                                       If(soloBajoCosto, "q.bajo_costo", Nothing),
                                       If(soloNoListosFacturar, "q.falta_fiscal IS NOT NULL", Nothing),
                                       If(soloListosFacturar, "q.falta_fiscal IS NULL", Nothing)}.Where(Function(c) c IsNot Nothing)),
      "") &
vbLf & "ORDER BY q.existencia_alm DESC NULLS LAST, q.descripcion, q.id" &
If(tamanoPagina > 0, vbLf & "LIMIT @lim OFFSET @off", "")
            ' motivo_revision strips trailing digits and dots from the presentation code before
            ' comparing: 'KG25' becomes 'KG' and agrees with base unit KG, while 'CAJA12' against
            ' KG yields a message. The second check looks for another article with the same
            ' producto_base_id and stripped code but a different factor; with a NULL
            ' producto_base_id that equality never holds. TRIM removes spaces and pipes at both
            ' ends, and NULLIF turns an empty result into NULL for rows that need no review.
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Paging applies only when the page size is positive; otherwise the SQL has no
                ' LIMIT and every row is returned.
                If tamanoPagina > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@lim", tamanoPagina)
                    ' Example: page 3 with 50 rows per page gives OFFSET 100, and page 0 or a
                    ' negative page is treated as page 1. The ORDER BY ends in q.id, so ties break
                    ' the same way on every page.
                    da.SelectCommand.Parameters.AddWithValue("@off", Math.Max(0, pagina - 1) * tamanoPagina)
                End If
                ' Unlike BuscarArticulos, the text is matched only against code, description and
                ' main barcode, not the extra barcode table. A Nothing filter becomes '%%' and
                ' matches all rows.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                ' Almacen y sucursal van siempre, con DBNull cuando no se filtra:
                ' la consulta los compara contra NULL.
                da.SelectCommand.Parameters.AddWithValue("@almacen", If(almacenId.HasValue, CType(almacenId.Value, Object), DBNull.Value))
                da.SelectCommand.Parameters.AddWithValue("@sucursal", If(sucursalId.HasValue, CType(sucursalId.Value, Object), DBNull.Value))
                ' @imp1, @imp2 and @linea are bound only when their condition was appended. The
                ' soloExistencia, soloBajoCosto and fiscal filters need no parameters because they
                ' test columns of the outer query. Asking for both ready and not-ready rows
                ' returns nothing.
                If impuesto1Id.HasValue Then da.SelectCommand.Parameters.AddWithValue("@imp1", impuesto1Id.Value)
                If impuesto2Id.HasValue Then da.SelectCommand.Parameters.AddWithValue("@imp2", impuesto2Id.Value)
                If lineaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@linea", lineaId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Condición SQL sobre las columnas de familias PRESENTA para el
    ''' filtro de tipo de unidad del catálogo general.</summary>
    Private Function FragmentoTipoUnidad(ByVal tipoUnidad As String) As String
        ' Familia de exactamente dos articulos activos con el mismo producto base.
        Dim cumpleFamiliaPresenta As String = "(a.producto_base_id IS NOT NULL AND (SELECT COUNT(*) FROM cat_articulos h" & vbLf &
            "                 WHERE h.producto_base_id = a.producto_base_id AND h.activo = true) = 2)"
        ' Una conversion activa, o tres o mas presentaciones del mismo producto base.
        Dim cumplePresenta As String = "(EXISTS (SELECT 1 FROM cat_articulos_conversion c" & vbLf &
            "                 WHERE c.activo = true AND (c.consumidor_articulo_id = a.id OR c.fuente_articulo_id = a.id))" &
            " OR (a.producto_base_id IS NOT NULL AND (SELECT COUNT(*) FROM cat_articulos h" & vbLf &
            "                 WHERE h.producto_base_id = a.producto_base_id AND h.activo = true) >= 3))"
        ' The family counts include the article itself but only active members, and a NULL
        ' producto_base_id fails both family tests. SIMPLE means no alternate unit, not in a
        ' two-member family and not PRESENTA. ALTERNA means an alternate unit or a two-member
        ' family. PRESENTA means an active conversion on either side, or a family of three or
        ' more. The sets overlap: an article with an alternate unit in a three-member family is
        ' both ALTERNA and PRESENTA. Unknown or blank values add nothing.
        Select Case (If(tipoUnidad, "")).Trim().ToUpperInvariant()
            Case "SIMPLE"
                Return " AND a.unidad_alterna_id IS NULL AND NOT " & cumpleFamiliaPresenta & " AND NOT " & cumplePresenta
            Case "ALTERNA"
                Return " AND (a.unidad_alterna_id IS NOT NULL OR " & cumpleFamiliaPresenta & ")"
            Case "PRESENTA"
                Return " AND " & cumplePresenta
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>Configuración de empresa de impuestos personalizados (slots activos con nombre).</summary>
    Public Function ObtenerConfiguracionImpuestosEmpresa(ByVal empresaId As Integer) As DataTable
        ' Returns every slot row of the company, active or not, with activo as a column; the
        ' caller decides which rows to use.
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
"SELECT slot, nombre, activo FROM tes_empresas_impuestos WHERE empresa_id=@e", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empresaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Indicadores IVA/IEPS de una clave SAT (para refrescar al escribirla).</summary>
    Public Function ObtenerIndicadoresImpuestoClaveSat(ByVal clave As String) As DataTable
        ' Nothing becomes empty, and the key is compared as citext. An unknown key gives an empty
        ' table, so callers must check the row count before reading the flags.
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
"SELECT incluye_iva, incluye_ieps FROM cat_sat_clave_prod_serv WHERE clave=@c::citext LIMIT 1", cn)
                da.SelectCommand.Parameters.AddWithValue("@c", If(clave, ""))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Actualiza el nombre corto de un artículo. Se abre sin transacción y solo toca
    ''' ese dato.
    ''' </summary>
    ''' <param name="nombreCorto">Nombre corto del artículo; vacío o null lo deja sin nombre corto.</param>
    Public Sub ActualizarNombreCorto(ByVal articuloId As Integer, ByVal nombreCorto As String)
        Using cn = ObtenerConexion()
            cn.Open()
            ' The company fragment is appended to the WHERE, so an id outside it updates nothing.
            Using cmd As New NpgsqlCommand(
                "UPDATE cat_articulos SET nombre_corto=@n WHERE id=@id" &
                Sesion.FragmentoFiltroEmpresa("empresa_id", permitirNulo:=False), cn)
                ' Whitespace-only input is stored as NULL; anything else is trimmed first, so '
                ' Cafe ' becomes 'Cafe'.
                cmd.Parameters.AddWithValue("@n",
                    If(Not String.IsNullOrWhiteSpace(nombreCorto), CType(nombreCorto.Trim(), Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", articuloId)
                ' The affected row count is ignored, so an article that does not exist raises no
                ' error.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Asigna o corrige las claves SAT de un artículo. Abre su propia transacción y
    ''' valida que cada clave exista en su catálogo; asigna solo los campos indicados.
    ''' </summary>
    Public Function AsignarClavesSat(ByVal articuloId As Integer, ByVal claveProdServ As String, ByVal claveUnidad As String) As ClavesSatArticuloResultadoDTO
        ' Both keys are normalized first, so Nothing and blanks mean leave unchanged. When both
        ' are blank the call fails before any connection opens.
        claveProdServ = If(claveProdServ, "").Trim()
        claveUnidad = If(claveUnidad, "").Trim()
        If claveProdServ = "" AndAlso claveUnidad = "" Then
            Throw New InvalidOperationException("No se indico ninguna clave por cambiar.")
        End If
        Using cn = ObtenerConexion()
            cn.Open()
            ' The key checks run before the transaction and before the article is locked, so an
            ' unknown key aborts without touching the row.
            If claveProdServ <> "" Then
                Using cmd As New NpgsqlCommand("SELECT 1 FROM cat_sat_clave_prod_serv WHERE clave=@c", cn)
                    cmd.Parameters.AddWithValue("@c", claveProdServ)
                    If cmd.ExecuteScalar() Is Nothing Then
                        Throw New InvalidOperationException($"La clave de producto/servicio {claveProdServ} no existe en el catalogo del SAT.")
                    End If
                End Using
            End If
            If claveUnidad <> "" Then
                ' This check works the same way as the product/service check, against the unit
                ' catalog.
                Using cmd As New NpgsqlCommand("SELECT 1 FROM cat_sat_clave_unidad WHERE clave=@c", cn)
                    cmd.Parameters.AddWithValue("@c", claveUnidad)
                    If cmd.ExecuteScalar() Is Nothing Then
                        Throw New InvalidOperationException($"La clave de unidad {claveUnidad} no existe en el catalogo del SAT.")
                    End If
                End Using
            End If
            ' Leaving this block without Commit, as the throw for a missing article does, disposes
            ' the transaction uncommitted, so nothing is written.
            Using tran = cn.BeginTransaction()
                Dim res As New ClavesSatArticuloResultadoDTO With {.ArticuloId = articuloId}
                ' FOR UPDATE locks the article row until commit, so the reported before values and
                ' the written values refer to the same state. The company fragment limits which
                ' ids can be found.
                Using cmd As New NpgsqlCommand("SELECT codigo::text, COALESCE(clave_prod_serv_sat,''), COALESCE(clave_unidad_sat,'') FROM cat_articulos WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", permitirNulo:=False) & " FOR UPDATE", cn, tran)
                    cmd.Parameters.AddWithValue("@id", articuloId)
                    Using rd = cmd.ExecuteReader()
                        ' An id outside the company fragment is reported as not existing, just
                        ' like an unknown id.
                        If Not rd.Read() Then Throw New InvalidOperationException($"El articulo {articuloId} no existe.")
                        res.Codigo = rd.GetString(0)
                        res.ClaveProdServAntes = rd.GetString(1)
                        res.ClaveUnidadAntes = rd.GetString(2)
                    End Using
                End Using
                ' A blank argument keeps the previous key. Example: with previous keys P and U, a
                ' call with ('', 'X') writes P and X and reports P to P and U to X.
                res.ClaveProdServDespues = If(claveProdServ <> "", claveProdServ, res.ClaveProdServAntes)
                res.ClaveUnidadDespues = If(claveUnidad <> "", claveUnidad, res.ClaveUnidadAntes)
                Using cmd As New NpgsqlCommand(
                    "UPDATE cat_articulos SET clave_prod_serv_sat=NULLIF(@p,''), clave_unidad_sat=NULLIF(@u,'') WHERE id=@id", cn, tran)
                    cmd.Parameters.AddWithValue("@p", res.ClaveProdServDespues)
                    cmd.Parameters.AddWithValue("@u", res.ClaveUnidadDespues)
                    cmd.Parameters.AddWithValue("@id", articuloId)
                    cmd.ExecuteNonQuery()
                End Using
                tran.Commit()
                Return res
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns one row for the id, or none if it is unknown, without the company fragment. Costs
    ''' are turned from stored base into net with the article's own taxes through SqlNetoDesdeBase,
    ''' while precio_venta1..5 come out as stored. Booleans come back as 'Si'/'No' text: a NULL
    ''' permite_fraccion reads as Si and a NULL producir_al_vender as No. SAT descriptions are empty
    ''' when the key has no catalog row.
    ''' </summary>
    Public Function ObtenerArticuloDetalle(ByVal articuloId As Integer) As DataTable
        Dim dt As New DataTable
        Dim sql As String =
"SELECT a.id,a.codigo,a.descripcion,a.nombre_corto,a.codigo_barras,a.linea_id,a.grupo_id,a.marca_id,a.proveedor_principal_id,a.unidad_base_id,a.unidad_alterna_id,a.factor_conversion,a.moneda_venta_id,a.moneda_compra_id,a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id," &
ImpuestosPos.SqlNetoDesdeBase("a", "COALESCE(a.costo_ultimo,0)") & " costo_ultimo," &
ImpuestosPos.SqlNetoDesdeBase("a", "COALESCE(a.costo_promedio,0)") & " costo_promedio," &
"a.precio_venta1,a.precio_venta2,a.precio_venta3,a.precio_venta4,a.precio_venta5,a.inventario_minimo,a.inventario_reorden,a.inventario_maximo,a.alto_cm,a.ancho_cm,a.fondo_cm,a.peso,a.tipo_producto,a.vida_util_valor,COALESCE(a.vida_util_unidad,'') vida_util_unidad,CASE WHEN a.controla_serie=true THEN 'Si' ELSE 'No' END serie,CASE WHEN a.controla_lote=true THEN 'Si' ELSE 'No' END lote,CASE WHEN a.tiene_vida_util=true THEN 'Si' ELSE 'No' END vidautil,CASE WHEN a.permite_existencia_negativa=true THEN 'Si' ELSE 'No' END permite_negativo,CASE WHEN COALESCE(a.permite_fraccion,true)=true THEN 'Si' ELSE 'No' END permite_fraccion,CASE WHEN COALESCE(a.producir_al_vender,false)=true THEN 'Si' ELSE 'No' END producir_al_vender,COALESCE(a.venta_minima,0) venta_minima,COALESCE(a.venta_minima_importe,0) venta_minima_importe,CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo,CASE WHEN a.usa_bascula=true THEN 'Si' ELSE 'No' END usa_bascula,COALESCE(a.clave_prod_serv_sat,'') clave_prod_serv_sat,COALESCE(a.clave_unidad_sat,'') clave_unidad_sat,COALESCE(a.clave_unidad_sat_secundaria,'') clave_unidad_sat_secundaria,CASE WHEN a.iva_exento=true THEN 'Si' ELSE 'No' END iva_exento,a.objeto_impuesto,COALESCE(ps.descripcion,'') desc_prod_serv,COALESCE(us1.nombre,'') desc_unidad_sat,COALESCE(us2.nombre,'') desc_unidad_sat2,COALESCE(a.fraccion_arancelaria,'') fraccion_arancelaria,COALESCE(a.pais_origen,'') pais_origen,COALESCE(a.descripcion_pais_origen,'') descripcion_pais_origen,CASE WHEN a.es_importado=true THEN 'Si' ELSE 'No' END es_importado,a.porcentaje_dta,CASE WHEN a.material_peligroso=true THEN 'Si' ELSE 'No' END material_peligroso FROM cat_articulos a LEFT JOIN cat_sat_clave_prod_serv ps ON ps.clave=a.clave_prod_serv_sat LEFT JOIN cat_sat_clave_unidad us1 ON us1.clave=a.clave_unidad_sat LEFT JOIN cat_sat_clave_unidad us2 ON us2.clave=a.clave_unidad_sat_secundaria WHERE a.id=@id"
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@id", articuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Guarda el articulo completo. Devuelve el Id del articulo guardado (el mismo
    ''' Id si fue una actualizacion).
    ''' </summary>
    ''' <param name="exigirPrecioAlta">Cuando es False, el alta NO siembra el precio al
    ''' menudeo en el rango ni lo pasa a la validacion de impuestos: el llamador
    ''' confirmo que el articulo sale sin lista.</param>
    Public Function GuardarArticulo(ByVal dto As ArticuloGuardarDTO,
                                    Optional ByVal exigirPrecioAlta As Boolean = True) As Integer
        ' Id 0 means insert. Any other id updates that row, further limited by the company
        ' fragment appended to the UPDATE.
        Dim esAlta As Boolean = dto.Id = 0
        Dim sql As String
        If esAlta Then
            ' Only the INSERT writes empresa_id and precio_venta1..5; the UPDATE leaves those
            ' columns as stored.
            sql = "INSERT INTO cat_articulos(empresa_id,codigo,descripcion,nombre_corto,codigo_barras,linea_id,grupo_id,marca_id,proveedor_principal_id,unidad_base_id,unidad_alterna_id,factor_conversion,moneda_venta_id,moneda_compra_id,impuesto_id,impuesto2_id,impuesto3_id,impuesto4_id,impuesto5_id,costo_ultimo,costo_promedio,precio_venta1,precio_venta2,precio_venta3,precio_venta4,precio_venta5,alto_cm,ancho_cm,fondo_cm,peso,tipo_producto,controla_serie,controla_lote,tiene_vida_util,vida_util_valor,vida_util_unidad,permite_existencia_negativa,permite_fraccion,producir_al_vender,venta_minima,venta_minima_importe,activo,usa_bascula,clave_prod_serv_sat,clave_unidad_sat,clave_unidad_sat_secundaria,iva_exento,objeto_impuesto,fraccion_arancelaria,pais_origen,descripcion_pais_origen,es_importado,porcentaje_dta,material_peligroso) " &
                  "VALUES(@empresa_id,@codigo,@descripcion,@corto,@barras,@linea,@grupo,@marca,@proveedor,@unidad,@unidad_alt,@factor,@moneda_venta,@moneda_compra,@impuesto,@impuesto2,@impuesto3,@impuesto4,@impuesto5,@costo,@costoPromedio,@precio1,@precio2,@precio3,@precio4,@precio5,@alto,@ancho,@fondo,@peso,@tipoProducto,@serie,@lote,@vidaUtil,@vidaUtilValor,@vidaUtilUnidad,@permiteNegativo,@permiteFraccion,@producirAlVender,@ventaMinima,@ventaMinimaImporte,@activo,@usaBascula,@claveSat,@claveUnidadSat,@claveUnidadSat2,@ivaExento,@objetoImpuesto,@fraccion,@paisOrigen,@descPaisOrigen,@esImportado,@porcentajeDta,@materialPeligroso)"
        Else
            ' The codigo assignment must stay exactly 'codigo=@codigo::citext', because the
            ' Replace before execution searches for that text so a blank code can keep the current
            ' one.
            sql = "UPDATE cat_articulos SET codigo=@codigo::citext,descripcion=@descripcion,nombre_corto=@corto,codigo_barras=@barras::citext,linea_id=@linea,grupo_id=@grupo,marca_id=@marca,proveedor_principal_id=@proveedor,unidad_base_id=@unidad,unidad_alterna_id=@unidad_alt,factor_conversion=@factor,moneda_venta_id=@moneda_venta,moneda_compra_id=@moneda_compra,impuesto_id=@impuesto,impuesto2_id=@impuesto2,impuesto3_id=@impuesto3,impuesto4_id=@impuesto4,impuesto5_id=@impuesto5,costo_ultimo=@costo,costo_promedio=@costoPromedio,alto_cm=@alto,ancho_cm=@ancho,fondo_cm=@fondo,peso=@peso,tipo_producto=@tipoProducto,controla_serie=@serie,controla_lote=@lote,tiene_vida_util=@vidaUtil,vida_util_valor=@vidaUtilValor,vida_util_unidad=@vidaUtilUnidad,permite_existencia_negativa=@permiteNegativo,permite_fraccion=@permiteFraccion,producir_al_vender=@producirAlVender,venta_minima=@ventaMinima,venta_minima_importe=@ventaMinimaImporte,activo=@activo,usa_bascula=@usaBascula,clave_prod_serv_sat=@claveSat,clave_unidad_sat=@claveUnidadSat,clave_unidad_sat_secundaria=@claveUnidadSat2,iva_exento=@ivaExento,objeto_impuesto=@objetoImpuesto,fraccion_arancelaria=@fraccion,pais_origen=@paisOrigen,descripcion_pais_origen=@descPaisOrigen,es_importado=@esImportado,porcentaje_dta=@porcentajeDta,material_peligroso=@materialPeligroso WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", permitirNulo:=False)
        End If
        Dim articuloId As Integer = dto.Id

        Using cn = ObtenerConexion()
            ' Tax validation and the objeto decision below run before any write and outside any
            ' transaction.
            cn.Open()
            ' Impuestos que contradicen el objeto IMPUESTO de su clave SAT.
            PrecioNetoPos.ExigirImpuestosSat(cn, Nothing,
                {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id}, "El articulo")

            '' Objeto de impuesto: vacio, 01 o 02 se decide solo. Con algun impuesto
            '' el articulo es SI OBJETO (02); sin ninguno, 01.
            If String.IsNullOrWhiteSpace(dto.ObjetoImpuesto) OrElse dto.ObjetoImpuesto = "01" OrElse dto.ObjetoImpuesto = "02" Then
                ' Blank, 01 and 02 are recomputed from the five tax ids; any other code is kept as
                ' entered. Example: only Impuesto3Id set gives 02, and no tax set gives 01 even if
                ' 02 was entered.
                Dim conImpuesto As Boolean = {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id}.Any(Function(x) x.HasValue)
                dto.ObjetoImpuesto = If(conImpuesto, "02", "01")
            End If

            ' Un articulo activo no puede quedar con problemas de impuestos que
            ' bloquean: el diagnostico decide, con la misma lista que muestra el
            ' semaforo. En el alta se le pasa el precio al menudeo que se captura,
            ' salvo que el llamador no exija precio.
            If dto.Activo Then
                ' Only problems flagged Bloquea stop the save, and only when the article is saved
                ' as active; an inactive save skips the diagnosis entirely. The retail price is
                ' passed only on insert, and only when exigirPrecioAlta is True.
                Dim problemas = DiagnosticoImpuestosPos.ValidarArticulo(cn, dto.EmpresaId, dto.ObjetoImpuesto,
                    {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id},
                    dto.Id, dto.TipoProducto,
                    If(esAlta AndAlso exigirPrecioAlta, CType(dto.Precio1, Decimal?), Nothing)).
                    Where(Function(p) p.Bloquea).ToList()
                If problemas.Count > 0 Then
                    ' The previous activo value only picks the wording. An insert or an already
                    ' active article gets the message about not staying active; an inactive
                    ' article being activated gets the message about not activating. A missing row
                    ' or a NULL counts as inactive.
                    Dim activoAntes As Boolean = False
                    If Not esAlta Then
                        Using cmd As New NpgsqlCommand("SELECT activo FROM cat_articulos WHERE id=@id", cn)
                            cmd.Parameters.AddWithValue("@id", dto.Id)
                            Dim antes = cmd.ExecuteScalar()
                            activoAntes = antes IsNot Nothing AndAlso Not IsDBNull(antes) AndAlso Convert.ToBoolean(antes)
                        End Using
                    End If
                    Dim encabezado As String = If(esAlta OrElse activoAntes,
                        "El articulo no se puede dejar activo por como quedaron sus impuestos:",
                        "Este articulo NO SE PUEDE ACTIVAR porque tiene errores de impuestos:")
                    Dim pie As String = If(esAlta OrElse activoAntes,
                        "Corrige lo de arriba, o guardalo como inactivo mientras lo averiguas.",
                        "Mientras siga asi se queda desactivado, para que no se pueda facturar, no mueva inventario y no aparezca en el punto de venta.")
                    ' The message is the header, a blank line, one '- Problema: Detalle' line per
                    ' blocking problem, another blank line, then the footer.
                    Throw New InvalidOperationException(encabezado & vbCrLf & vbCrLf & String.Join(vbCrLf, problemas.Select(Function(p) $"- {p.Problema}: {p.Detalle}")) & vbCrLf & vbCrLf & pie)
                End If
            End If

            ' Only an insert runs in a transaction, so the code reservation, the insert and the
            ' seeded price rows commit together. An update runs each command on its own.
            Dim tx As NpgsqlTransaction = If(esAlta, cn.BeginTransaction(), Nothing)
            ' En el alta, AsegurarCodigo deja un codigo libre antes de insertar.
            Dim codigoReal As String = (If(dto.Codigo, "")).Trim()
            ' The reserved code is written back to the DTO, so the caller sees the code actually
            ' stored.
            If esAlta Then codigoReal = CodigosPos.AsegurarCodigo(cn, tx, "articulos", dto.EmpresaId, codigoReal)
            dto.Codigo = codigoReal
            ' On update, the Replace lets an empty code keep the current one: Codigo '' leaves
            ' codigo unchanged, while 'A10' sets it. The INSERT text does not contain the searched
            ' text and is left as it is.
            Using cmd As New NpgsqlCommand(sql.Replace("codigo=@codigo::citext", "codigo=COALESCE(NULLIF(@codigo,'')::citext,codigo)"), cn, tx)
                ' @id is bound on insert too, but the INSERT text never reads it.
                cmd.Parameters.AddWithValue("@id", If(esAlta, 0, dto.Id))
                cmd.Parameters.AddWithValue("@empresa_id", dto.EmpresaId)
                cmd.Parameters.AddWithValue("@codigo", codigoReal)
                cmd.Parameters.AddWithValue("@descripcion", dto.Descripcion)
                ' Nothing becomes NULL, but an empty string is stored as empty, unlike in
                ' ActualizarNombreCorto.
                cmd.Parameters.AddWithValue("@corto", If(dto.NombreCorto, DBNull.Value))
                cmd.Parameters.AddWithValue("@barras", If(dto.CodigoBarras, DBNull.Value))
                ' A missing or non-positive line falls back to the default family of the DTO's
                ' company. When EmpresaId is not positive, the session's active company is used
                ' instead. Either way @linea is never NULL.
                Dim lineaEf As Integer = If(dto.LineaId.HasValue AndAlso dto.LineaId.Value > 0, dto.LineaId.Value, SistemaBootstrap.ObtenerFamiliaPorDefectoId(cn, Nothing, If(dto.EmpresaId > 0, dto.EmpresaId, Sesion.EmpresaActivaId)))
                cmd.Parameters.AddWithValue("@linea", lineaEf)
                cmd.Parameters.AddWithValue("@grupo", If(dto.GrupoId, DBNull.Value))
                cmd.Parameters.AddWithValue("@marca", If(dto.MarcaId, DBNull.Value))
                cmd.Parameters.AddWithValue("@proveedor", If(dto.ProveedorId, DBNull.Value))
                cmd.Parameters.AddWithValue("@unidad", If(dto.UnidadBaseId, DBNull.Value))
                cmd.Parameters.AddWithValue("@unidad_alt", If(dto.UnidadAlternaId, DBNull.Value))
                cmd.Parameters.AddWithValue("@factor", dto.FactorConversion)
                cmd.Parameters.AddWithValue("@moneda_venta", If(dto.MonedaVentaId, DBNull.Value))
                cmd.Parameters.AddWithValue("@moneda_compra", If(dto.MonedaCompraId, DBNull.Value))
                cmd.Parameters.AddWithValue("@impuesto", If(dto.ImpuestoId, DBNull.Value))
                cmd.Parameters.AddWithValue("@impuesto2", If(dto.Impuesto2Id, DBNull.Value))
                cmd.Parameters.AddWithValue("@impuesto3", If(dto.Impuesto3Id, DBNull.Value))
                cmd.Parameters.AddWithValue("@impuesto4", If(dto.Impuesto4Id, DBNull.Value))
                cmd.Parameters.AddWithValue("@impuesto5", If(dto.Impuesto5Id, DBNull.Value))
                ' LOS COSTOS SE GUARDAN NETOS, SIN NINGUN IMPUESTO: el formulario los
                ' entrega con impuestos y aqui se les quita con el factor de los
                ' impuestos capturados.
                Dim factorNuevo As ImpuestosPos.FactorImpuestos =
                    ImpuestosPos.FactorDe(cn, Nothing, {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id})
                ' The conversion uses the factor of the taxes being saved, not the stored ones, so
                ' changing the taxes and the cost together converts with the new taxes.
                Dim costo As Decimal = factorNuevo.BaseUnitaria(dto.CostoUltimo)
                Dim costoPromedio As Decimal = factorNuevo.BaseUnitaria(dto.CostoPromedio)
                ' Example: a stored base of 10 was shown as 11.5 under the old taxes. If the form
                ' sends 11.5 back, base 10 is kept exactly rather than recomputed, which matters
                ' when the taxes changed. Any other value is converted with the new factor.
                If Not esAlta Then
                    ' Un articulo ya existente conserva el costo guardado si el
                    ' formulario devuelve el mismo neto que se le mostro (calculado con
                    ' el factor del articulo guardado).
                    Dim factorViejoAlta As ImpuestosPos.FactorImpuestos =
                        ImpuestosPos.FactorArticulo(cn, Nothing, dto.Id)
                    Using cmdCosto As New NpgsqlCommand("SELECT COALESCE(costo_ultimo,0), COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@id", cn)
                        cmdCosto.Parameters.AddWithValue("@id", dto.Id)
                        Using rd = cmdCosto.ExecuteReader()
                            If rd.Read() Then
                                ' The form value is rounded to 4 decimals before the comparison; a
                                ' value that differs in any of those decimals is treated as an
                                ' edit.
                                If factorViejoAlta.NetoUnitario(rd.GetDecimal(0)) = Math.Round(dto.CostoUltimo, 4) Then costo = rd.GetDecimal(0)
                                If factorViejoAlta.NetoUnitario(rd.GetDecimal(1)) = Math.Round(dto.CostoPromedio, 4) Then costoPromedio = rd.GetDecimal(1)
                            End If
                        End Using
                    End Using
                End If
                cmd.Parameters.AddWithValue("@costo", costo)
                cmd.Parameters.AddWithValue("@costoPromedio", costoPromedio)
                Dim factorPrecio As ImpuestosPos.FactorImpuestos =
                    ImpuestosPos.FactorDe(cn, Nothing, {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id})
                cmd.Parameters.AddWithValue("@precio1", factorPrecio.BaseUnitaria(dto.Precio1))
                cmd.Parameters.AddWithValue("@precio2", factorPrecio.BaseUnitaria(dto.Precio2))
                cmd.Parameters.AddWithValue("@precio3", factorPrecio.BaseUnitaria(dto.Precio3))
                cmd.Parameters.AddWithValue("@precio4", factorPrecio.BaseUnitaria(dto.Precio4))
                cmd.Parameters.AddWithValue("@precio5", factorPrecio.BaseUnitaria(dto.Precio5))
                cmd.Parameters.AddWithValue("@alto", dto.AltoCm)
                cmd.Parameters.AddWithValue("@ancho", dto.AnchoCm)
                cmd.Parameters.AddWithValue("@fondo", dto.FondoCm)
                cmd.Parameters.AddWithValue("@peso", dto.Peso)
                ' A blank product type is stored as COMPRA.
                cmd.Parameters.AddWithValue("@tipoProducto", If(String.IsNullOrWhiteSpace(dto.TipoProducto), "COMPRA", dto.TipoProducto))
                cmd.Parameters.AddWithValue("@serie", dto.ControlaSerie)
                cmd.Parameters.AddWithValue("@lote", dto.ControlaLote)
                cmd.Parameters.AddWithValue("@vidaUtil", dto.TieneVidaUtil)
                ' When TieneVidaUtil is False, both shelf-life fields are written as NULL, so
                ' turning it off on update clears them.
                cmd.Parameters.AddWithValue("@vidaUtilValor", If(dto.TieneVidaUtil AndAlso dto.VidaUtilValor.HasValue, CType(dto.VidaUtilValor.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@vidaUtilUnidad", If(dto.TieneVidaUtil AndAlso Not String.IsNullOrWhiteSpace(dto.VidaUtilUnidad), CType(dto.VidaUtilUnidad, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@permiteNegativo", dto.PermiteExistenciaNegativa)
                cmd.Parameters.AddWithValue("@permiteFraccion", dto.PermiteFraccion)
                cmd.Parameters.AddWithValue("@producirAlVender", dto.ProducirAlVender)
                cmd.Parameters.AddWithValue("@ventaMinima", dto.VentaMinima)
                cmd.Parameters.AddWithValue("@ventaMinimaImporte", dto.VentaMinimaImporte)
                cmd.Parameters.AddWithValue("@activo", dto.Activo)
                cmd.Parameters.AddWithValue("@usaBascula", dto.UsaBascula)
                cmd.Parameters.AddWithValue("@claveSat", If(dto.ClaveProdServSat, DBNull.Value))
                cmd.Parameters.AddWithValue("@claveUnidadSat", If(dto.ClaveUnidadSat, DBNull.Value))
                cmd.Parameters.AddWithValue("@claveUnidadSat2", If(dto.ClaveUnidadSatSecundaria, DBNull.Value))
                cmd.Parameters.AddWithValue("@ivaExento", dto.IvaExento)
                cmd.Parameters.AddWithValue("@objetoImpuesto", If(dto.ObjetoImpuesto, DBNull.Value))
                cmd.Parameters.AddWithValue("@materialPeligroso", dto.MaterialPeligroso)
                cmd.Parameters.AddWithValue("@fraccion", If(dto.FraccionArancelaria, DBNull.Value))
                cmd.Parameters.AddWithValue("@paisOrigen", If(dto.PaisOrigen, DBNull.Value))
                cmd.Parameters.AddWithValue("@descPaisOrigen", If(dto.DescripcionPaisOrigen, DBNull.Value))
                cmd.Parameters.AddWithValue("@esImportado", dto.EsImportado)
                cmd.Parameters.AddWithValue("@porcentajeDta", dto.PorcentajeDta)

                ' La actualizacion pasa por PreciosPos.ConservandoNeto.
                ' El INSERT cae en la restriccion única (empresa_id, codigo) solo si
                ' otra alta se coló entre AsegurarCodigo y este punto; va dentro de la
                ' misma transacción, así que reintentar no tiene sentido: se traduce el
                ' fallo a un mensaje que sugiere el siguiente código disponible.
                Try
                    If esAlta Then
                        cmd.ExecuteNonQuery()
                        ' The new id comes from CompatibilidadPg.LastInsertedId; the price rows
                        ' below and the return value both use it.
                        articuloId = CType(CompatibilidadPg.LastInsertedId(cmd), Integer)
                    Else
                        PreciosPos.ConservandoNeto(cn, Nothing, Function() cmd.ExecuteNonQuery())
                    End If
                Catch ex As PostgresException When ex.SqlState = "23505" AndAlso ex.ConstraintName = "uq_articulos_empresa_codigo"
                    If tx IsNot Nothing Then tx.Rollback()
                    Throw New InvalidOperationException(CodigosPos.MensajeDuplicado("articulos", dto.EmpresaId, codigoReal))
                End Try
            End Using

            ' En el alta guarda los 5 precios por lista (PV1..PV5) con su moneda.
            Dim factor As ImpuestosPos.FactorImpuestos =
                ImpuestosPos.FactorDe(cn, Nothing, {dto.ImpuestoId, dto.Impuesto2Id, dto.Impuesto3Id, dto.Impuesto4Id, dto.Impuesto5Id})
            ' Applies the same base conversion as @precio1..5, taken again for the per-list rows.
            Dim precios() As Decimal = {dto.Precio1, dto.Precio2, dto.Precio3, dto.Precio4, dto.Precio5}.
                Select(Function(p) factor.BaseUnitaria(p)).ToArray()
            ' The upper bound is -1 on update, so the loop runs only for inserts. It writes the
            ' company's active lists by rank (orden, then id), up to five.
            Dim listasEmpresa As New List(Of Integer)
            If esAlta Then
                ' Lists are read in rank order: lowest orden first, with id breaking ties.
                Using cmdL As New NpgsqlCommand("SELECT id FROM cat_listas_precios WHERE empresa_id=@e AND activo ORDER BY orden, id", cn, tx)
                    cmdL.Parameters.AddWithValue("@e", dto.EmpresaId)
                    Using rdL = cmdL.ExecuteReader()
                        While rdL.Read()
                            listasEmpresa.Add(rdL.GetInt32(0))
                        End While
                    End Using
                End Using
            End If
            ' Example: three active lists give lp 0 to 2, which writes Precio1..3 to the lists
            ' ranked 1..3 and drops Precio4 and Precio5. No active list gives an upper bound of -1
            ' and writes no rows.
            For lp As Integer = 0 To If(esAlta, Math.Min(precios.Length, listasEmpresa.Count) - 1, -1)
                Using cmdP As New NpgsqlCommand(
            "INSERT INTO cat_articulo_precios(articulo_id,lista_precio_id,moneda_id,precio,activo) VALUES(@a, @l, @m, @p, @activo) ON CONFLICT (articulo_id,lista_precio_id) DO UPDATE SET moneda_id=@m,precio=@p,activo=@activo", cn)
                    cmdP.Parameters.AddWithValue("@a", articuloId)
                    cmdP.Parameters.AddWithValue("@l", listasEmpresa(lp))
                    cmdP.Parameters.AddWithValue("@m", If(dto.MonedaVentaId, DBNull.Value))
                    cmdP.Parameters.AddWithValue("@p", precios(lp))
                    cmdP.Parameters.AddWithValue("@activo", dto.Activo)
                    cmdP.ExecuteNonQuery()
                End Using
            Next

            ' En el alta, el precio al menudeo capturado crea un rango para cualquier
            ' sucursal y cantidad ($0 a 999999.999999) en la lista primaria de la
            ' empresa: PUBLICO si existe y, si no, la primera activa.
            If esAlta Then
                ' Skipped when the caller waived the price, or when Precio1 is zero or negative.
                If exigirPrecioAlta AndAlso dto.Precio1 > 0 Then
                    ' Se guarda SIN impuestos, como todos los precios.
                    Using cmdR As New NpgsqlCommand(vbLf &
"INSERT INTO cat_articulo_precios_rango (articulo_id, sucursal_id, lista_precio_id, limite_inferior, limite_superior, precio, activo)" & vbLf &
"SELECT @a, NULL, l.id, 0, 999999.999999, @p, true" & vbLf &
"  FROM cat_listas_precios l" & vbLf &
" WHERE l.empresa_id = @e AND l.activo" & vbLf &
" ORDER BY (l.codigo = 'PUBLICO'::citext) DESC, l.orden, l.id" & vbLf &
" LIMIT 1", cn, tx)
                        ' The list is chosen in SQL: the one whose code is PUBLICO in any letter
                        ' case comes first (citext), otherwise the lowest orden, then id. With no
                        ' active list the SELECT yields nothing and no range is inserted.
                        cmdR.Parameters.AddWithValue("@a", articuloId)
                        ' This is the same base amount as precios(0).
                        cmdR.Parameters.AddWithValue("@p", factor.BaseUnitaria(dto.Precio1))
                        cmdR.Parameters.AddWithValue("@e", dto.EmpresaId)
                        cmdR.ExecuteNonQuery()
                    End Using
                End If
            End If
            ' Commits the insert transaction; on update tx is Nothing and each command was already
            ' final.
            If Not tx Is Nothing Then
                tx.Commit()
                tx.Dispose()
            End If
        End Using

        ' Returns the new id on insert, or dto.Id on update, even when the company fragment
        ' matched no row.
        Return articuloId
    End Function


    ''' <summary>
    ''' Devuelve los articulos activos, filtrados por tipo de producto si se indica.
    ''' Usado para llenar combos en formularios. El empresa_id se respeta via
    ''' Sesion.FragmentoFiltroEmpresa.
    ''' </summary>
    Public Function ObtenerArticulosParaCombo(ByVal tipoProducto As String) As DataTable
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            ' Each row shows 'codigo - descripcion', and CONCAT treats a NULL part as empty. A
            ' blank or Nothing type lists active articles of every type.
            Dim sql As String = "SELECT id, CONCAT(codigo,' - ',descripcion) descripcion FROM cat_articulos " &
                                "WHERE activo=true" & If(Not String.IsNullOrEmpty(tipoProducto), " AND tipo_producto=@tp", "") &
                                Sesion.FragmentoFiltroEmpresa("empresa_id", permitirNulo:=False) & " ORDER BY descripcion"
            Using da As New NpgsqlDataAdapter(sql, cn)
                If Not String.IsNullOrEmpty(tipoProducto) Then da.SelectCommand.Parameters.AddWithValue("@tp", tipoProducto)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Datos del articulo para un renglon de compra: codigo, descripcion, ultimo
    ''' costo, unidades base y alterna y factor de conversion.
    ''' </summary>
    Public Function ObtenerInfoParaRenglonCompra(ByVal articuloId As Integer) As ArticuloParaCompraDTO
        Using cn = ObtenerConexion()
            cn.Open()
            ' The INNER JOIN on the base unit means an article without a valid base unit returns
            ' Nothing, just like an unknown id. A missing alternate unit comes back as id 0 and
            ' code ''.
            Using cmd As New NpgsqlCommand(
"SELECT a.codigo, a.descripcion, a.costo_ultimo, ub.id, ub.codigo, COALESCE(ua.id,0), COALESCE(ua.codigo,''), a.factor_conversion " &
"FROM cat_articulos a " &
"INNER JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
"LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id " &
"WHERE a.id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Return New ArticuloParaCompraDTO With {
                        .Codigo = rd.GetString(0),
                        .Descripcion = rd.GetString(1),
                        .CostoUltimo = rd.GetDecimal(2),
                        .UnidadBaseId = rd.GetInt32(3),
                        .UnidadBaseCodigo = rd.GetString(4),
                        .UnidadAltId = rd.GetInt32(5),
                        .UnidadAltCodigo = rd.GetString(6),
                        .FactorConversion = rd.GetDecimal(7)
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Información para armar un renglón de venta: costo promedio visible, si usa
    ''' báscula, si es kit, las dos unidades, el factor de conversión y códigos.
    ''' </summary>
    Public Function ObtenerInfoParaRenglonVenta(ByVal articuloId As Integer) As ArticuloParaVentaDTO
        Using cn = ObtenerConexion()
            cn.Open()
            ' Uses the same joins and the same missing-unit behaviour as
            ' ObtenerInfoParaRenglonCompra. A NULL average cost and a NULL usa_bascula read as 0
            ' and False.
            Using cmd As New NpgsqlCommand(
"SELECT a.codigo, a.descripcion, COALESCE(a.costo_promedio,0), ub.id, ub.codigo, COALESCE(ua.id,0), " &
"COALESCE(ua.codigo,''), a.factor_conversion, COALESCE(a.usa_bascula,false), (a.tipo_producto = 'KIT') " &
"FROM cat_articulos a " &
"INNER JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
"LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id " &
"WHERE a.id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    ' The average cost passes through AutorizacionCambiosPrecioPos.CostoVisible
                    ' before it reaches the DTO.
                    Return New ArticuloParaVentaDTO With {
                        .Codigo = rd.GetString(0),
                        .Descripcion = rd.GetString(1),
                        .CostoPromedio = AutorizacionCambiosPrecioPos.CostoVisible(rd.GetDecimal(2)),
                        .UnidadBaseId = rd.GetInt32(3),
                        .UnidadBaseCodigo = rd.GetString(4),
                        .UnidadAltId = rd.GetInt32(5),
                        .UnidadAltCodigo = rd.GetString(6),
                        .FactorConversion = rd.GetDecimal(7),
                        .RequiereBascula = Convert.ToBoolean(rd.GetValue(8)),
                        .EsKit = Convert.ToBoolean(rd.GetValue(9))
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Devuelve el catalogo de cat_unidades_medida activas ordenado por cuantas veces
    ''' se usa cada unidad como unidad base de un articulo activo. La unidad 'act' se
    ''' excluye.
    ''' </summary>
    Public Function ObtenerUnidadesMasUsadas() As DataTable
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            ' usos counts only active articles and applies the company fragment inside the
            ' subquery, while the unit list itself is not filtered by company. Unused units still
            ' appear, with 0, after the used ones, in code order.
            Using da As New NpgsqlDataAdapter(vbLf &
"SELECT u.id, u.codigo, u.descripcion, COALESCE(u.permite_decimales, true) permite_decimales," & vbLf &
"       (SELECT COUNT(*) FROM cat_articulos a WHERE a.unidad_base_id = u.id AND a.activo" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", permitirNulo:=False) & ") usos" & vbLf &
"  FROM cat_unidades_medida u" & vbLf &
" WHERE u.activo AND lower(u.codigo) <> 'act'" & vbLf &
" ORDER BY usos DESC, u.codigo", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Devuelve las líneas del ámbito VENTA que tienen al menos un artículo vendible, junto
    ''' con su imagen. Es el universo de las tiles de "Categorías" en el PDV; la imagen
    ''' va en (imagen_url, imagen_hash).
    ''' </summary>
    Public Function ObtenerLineasParaVenta(Optional ByVal almacenId As Integer? = Nothing,
                                           Optional ByVal ocultarSinExistencia As Boolean = False) As DataTable
        ' A line qualifies when it is active, lists VENTA in ambitos and owns at least one active
        ' article. With hiding on and a warehouse given, that article must also be a non-stock
        ' type or have positive available stock in the warehouse.
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            ' Lines with a positive orden come first, sorted by orden, then the rest by
            ' description: orden values 2, 0 and 1 come out as 1, 2, 0.
            Using da As New NpgsqlDataAdapter(vbLf &
"SELECT l.id, l.descripcion, COALESCE(l.imagen_url,'') imagen_url, COALESCE(l.imagen_hash,'') imagen_hash" & vbLf &
"FROM cat_lineas_articulo l" & vbLf &
"WHERE l.activo=true AND 'VENTA' = ANY(string_to_array(l.ambitos, ','))" & vbLf &
"  AND EXISTS (SELECT 1 FROM cat_articulos a" & vbLf &
"              WHERE a.linea_id = l.id AND a.activo = true" &
         If(ocultarSinExistencia AndAlso almacenId.HasValue,
            " AND (a.tipo_producto IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') OR COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id AND e.almacen_id = @alm), 0) > 0)", "") &
")" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", permitirNulo:=False) &
                " ORDER BY CASE WHEN COALESCE(l.orden,0) > 0 THEN 0 ELSE 1 END, COALESCE(l.orden,0), l.descripcion", cn)
                ' @alm is bound only when the stock condition was added to the text.
                If ocultarSinExistencia AndAlso almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Resuelve si el catálogo se presenta oculto para la sucursal: la opción específica de
    ''' la sucursal, y si no tiene, la de la empresa. Acepta sucursal Nothing.
    ''' </summary>
    Public Function PosOcultaSinExistencia(ByVal sucursalId As Integer?) As Boolean
        ' The setting is resolved in order: the branch's own value when non-NULL, then the
        ' company's, then False.
        Using cn = ObtenerConexion()
            cn.Open()
            If sucursalId.HasValue Then
                Using cmd As New NpgsqlCommand("SELECT pos_ocultar_sin_existencia FROM sis_sucursales WHERE id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", sucursalId.Value)
                    Dim v = cmd.ExecuteScalar()
                    ' Una sucursal sin determinar (NULL) hereda de la empresa, igual que
                    ' una que no existe. Solo una sucursal que de verdad fija la politica
                    ' manda sobre la de la empresa.
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CBool(v)
                End Using
            End If
            ' The company column has the opposite sense: hiding is the negation of
            ' permite_vender_sin_existencia, and COALESCE makes NULL mean no selling without
            ' stock, so the catalog hides. Example: a NULL branch value with company TRUE gives
            ' False, and a company NULL gives True. The company read is Sesion.EmpresaActivaId,
            ' not the branch's own.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(permite_vender_sin_existencia, FALSE) FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Not CBool(v)
            End Using
        End Using
        ' Reached only when the active company has no row.
        Return False
    End Function

    ''' <summary>Id, codigo y empresa de todos los articulos, por id.</summary>
    Public Function ObtenerCodigos() As DataTable
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            ' Covers every company, because no company fragment is appended.
            Using da As New NpgsqlDataAdapter("SELECT id, codigo, empresa_id FROM cat_articulos ORDER BY id", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Productos para las tiles del punto de venta (o de compra), con precio publico,
    ''' existencia, punto de reorden y numero de presentaciones. Con almacen se
    ''' ordenan por mas vendidos de ese almacen.
    ''' </summary>
    Public Function ObtenerProductosParaVentaTiles(ByVal lineaId As Integer?, ByVal almacenId As Integer?,
                                                   ByVal ocultarSinExistencia As Boolean,
                                                   Optional ByVal paraCompra As Boolean = False) As DataTable
        Dim dt As New DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            ' Stock is the available quantity. punto_reorden comes from that warehouse's row, or
            ' is 0 without a warehouse. presentaciones counts active articles sharing
            ' producto_base_id with a factor above 1, including the article itself when its own
            ' factor qualifies; a NULL producto_base_id gives 0. The WHERE requires the line to
            ' list VENTA, so articles without a line drop out despite the LEFT JOIN, even for
            ' purchases.
            Dim sql As String = "SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, " &
                PreciosPos.SqlPrecioPublicoTile("a", If(almacenId.HasValue, "@alm", "")) & " precio_venta1, COALESCE(a.imagen_hash,'') imagen_hash," & vbLf &
                "       COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e" & vbLf &
                "                  WHERE e.articulo_id = a.id" & If(almacenId.HasValue, " AND e.almacen_id=@alm", "") & "), 0) existencia," & vbLf &
                "       " & If(almacenId.HasValue, "COALESCE((SELECT r.punto_reorden FROM cat_existencias_articulo r WHERE r.articulo_id = a.id AND r.almacen_id=@alm), 0)", "0") & " punto_reorden," & vbLf &
                "       a.tipo_producto," & vbLf &
                "       COALESCE((SELECT COUNT(*) FROM cat_articulos h" & vbLf &
                "                  WHERE h.producto_base_id = a.producto_base_id AND h.activo = true" & vbLf &
                "                    AND COALESCE(h.presentacion_factor,1) > 1), 0) presentaciones" & vbLf &
                "FROM cat_articulos a" & vbLf &
                "LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id" & vbLf &
                "WHERE " & If(paraCompra, DiagnosticoImpuestosPos.SqlVisibleEnCompra("a"), "a.activo = true") & " AND 'VENTA' = ANY(string_to_array(l.ambitos, ','))"
            ' Purchase tiles leave out the types that are not stocked.
            If paraCompra Then
                sql &= " AND a.tipo_producto NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION')"
            End If
            ' Hiding by stock applies only to sales, and only when a warehouse is given.
            If ocultarSinExistencia AndAlso Not paraCompra AndAlso almacenId.HasValue Then
                sql &= " AND (a.tipo_producto IN ('SERVICIO','NO_INVENTARIABLE','KIT','FABRICACION') OR COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id AND e.almacen_id=@alm), 0) > 0)"
            End If
            sql = sql & If(lineaId.HasValue, " AND a.linea_id = @linea", "") & Sesion.FragmentoFiltroEmpresa("a.empresa_id", permitirNulo:=False)
            ' Dentro de una linea manda el orden manual del PDV.
            Dim ordenLinea As String = If(lineaId.HasValue, "CASE WHEN COALESCE(a.orden_pos,0) > 0 THEN 0 ELSE 1 END, COALESCE(a.orden_pos,0), ", "")
            ' Within a line, a positive orden_pos comes first, by value. With a warehouse, the
            ' position in ven_mas_vendidos comes next; articles absent from it get Int32.MaxValue
            ' and sort last. Description breaks any remaining ties. Example: with equal orden_pos,
            ' an article ranked 3 comes before one with no ranking.
            If almacenId.HasValue Then
                sql = sql & " ORDER BY " & ordenLinea & "COALESCE((SELECT v.posicion FROM ven_mas_vendidos v" & vbLf &
                    "                          WHERE v.articulo_id = a.id AND v.almacen_id = @alm), 2147483647), a.descripcion"
            Else
                sql = sql & " ORDER BY " & ordenLinea & "a.descripcion"
            End If
            Using da As New NpgsqlDataAdapter(sql, cn)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                If lineaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@linea", lineaId.Value)
                da.Fill(dt)
            End Using
        End Using
        ' PuntoReordenPos.MarcarExistencia works on the filled table after the connection has
        ' closed.
        PuntoReordenPos.MarcarExistencia(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Busca el artículo cuyo código, código de barras o código de barras adicional
    ''' coincide exactamente con el texto dado. Respeta el filtro de empresa, el ámbito
    ''' y la visibilidad (activo, o visible en compra). Se piden 2 para detectar
    ''' ambigüedad: si hay más de uno, o ninguno, devuelve Nothing.
    ''' </summary>
    ''' <param name="ambito">Ámbito de venta/compra (TALLER, PRODUCCION, VENTA o
    ''' INVENTARIO); vacío no filtra.</param>
    Public Function BuscarArticuloExacto(ByVal texto As String, Optional ByVal ambito As String = Nothing,
                                          Optional ByVal paraCompra As Boolean = False) As Integer?
        ' Both queries reuse these fragments. INVENTARIO gets no special handling here and is
        ' matched against line scopes like any other value.
        Dim fEmpresa As String = Sesion.FragmentoFiltroEmpresa("empresa_id", False) & FragmentoAmbito("cat_articulos", ambito)
        Dim visible As String = If(paraCompra, DiagnosticoImpuestosPos.SqlVisibleEnCompra("cat_articulos"), "activo=true")
        Using cn = ObtenerConexion()
            cn.Open()
            ' Comparisons are citext, so letter case is ignored, and a match on the code, the main
            ' barcode or any extra barcode counts. LIMIT 2 is enough to tell one match from
            ' several.
            Using cmd As New NpgsqlCommand(
                "SELECT id FROM cat_articulos WHERE " & visible &
                " AND (codigo=@t::citext OR codigo_barras=@t::citext OR EXISTS (SELECT 1 FROM cat_articulo_codigos_barras cb WHERE cb.articulo_id=cat_articulos.id AND cb.codigo_barras=@t::citext))" &
                fEmpresa & " LIMIT 2", cn)
                cmd.Parameters.AddWithValue("@t", texto)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        Dim id1 = rd.GetInt32(0)
                        ' Two exact matches return Nothing at once, without trying the numeric
                        ' fallback.
                        If rd.Read() Then Return Nothing ' ambiguo
                        Return id1
                    End If
                End Using
            End Using
            ' Cuando el texto es puro dígitos, también aceptamos match por código
            ' numérico cuyo valor coincida con el ingresado: "10000000" matchea
            ' "000000010000000". Si más de uno coincide, devolvemos Nothing para
            ' que el llamador decida.
            Dim t As String = If(texto, "").Trim
            ' The numeric fallback runs only when no exact match was found and the trimmed text is
            ' all digits; Nothing or blank text returns Nothing.
            If t.Length = 0 OrElse Not t.All(AddressOf Char.IsDigit) Then Return Nothing
            ' Leading zeros are stripped on both sides, so '0042' matches the codes '42' and
            ' '000042'. Text made only of zeros strips to '' and matches any all-zero code.
            Using cmd As New NpgsqlCommand(
                    "SELECT id FROM cat_articulos WHERE " & visible &
                    " AND codigo ~ '^[0-9]+$' AND LTRIM(codigo::text,'0') = LTRIM(@t,'0')" &
                    fEmpresa & " LIMIT 2", cn)
                cmd.Parameters.AddWithValue("@t", t)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Dim id1 = rd.GetInt32(0)
                    If rd.Read() Then Return Nothing ' ambiguo
                    Return id1
                End Using
            End Using
        End Using
    End Function

End Module
