' Keeps the article–supplier links in cat_articulo_proveedores in step with purchase documents.
' Every statement is built from one filter for qualifying purchase lines (SqlCompras) and one
' per-pair aggregate (CtePares), fed by a set of article/supplier pairs: either the pairs on one
' document or all pairs bought in a period. AlRegistrarCompra and AlCancelarCompra run inside the
' caller's transaction behind a savepoint, so a failure is logged without aborting the caller.
' Regenerar opens its own connection and transaction, always builds a preview report, and writes
' links and statistics only when aplicar is True.
Imports Npgsql

Public Module ProveedoresPorCompraPos

    Public Const PermisoRegenerar As String = "cxpRegenerarProveedores"

    ''' <summary>
    ''' Settings keys resolved by CasillaEncendida; registering a purchase assigns suppliers by
    ''' default, cancelling keeps manual links by default.
    ''' </summary>
    Public Const ClaveAsignarAlComprar As String = "ProveedoresPorCompraForm.chkAsignarAlComprar"
    Public Const ClaveQuitarManuales As String = "ProveedoresPorCompraForm.chkQuitarManuales"

    ''' <summary>
    ''' Written to the origen column; the cancel DELETE repeats these two literals inline, so
    ''' renaming one here must be matched there.
    ''' </summary>
    Public Const OrigenAutomatico As String = "automatico"
    Public Const OrigenHistorico As String = "automatico-historico"

    ''' <summary>
    ''' Caps only the rows kept in Regenerar's detail list while every counter covers all pairs,
    ''' e.g. 7000 pairs give ParesComprados 7000, 5000 detail rows and DetalleTopado True.
    ''' </summary>
    Public Const TopeDetalle As Integer = 5000

    ''' <summary>
    ''' Purchase lines that count: inventory-affecting COMPRA documents not cancelled, with a
    ''' supplier, positive quantity and non-negative total. Unit cost divides the net amount by the
    ''' equivalent quantity, or by the plain quantity when that is NULL; a zero divisor yields a
    ''' NULL cost instead of an error. The text ends inside a WHERE clause so callers append " AND
    ''' ..." conditions, and it joins cat_articulos as a so scope filters can use a.empresa_id.
    ''' </summary>
    Private Const SqlCompras As String = "SELECT d.articulo_id, doc.proveedor_id, doc.id doc_id, doc.fecha::date fecha, " &
        "       d.importe_neto / NULLIF(COALESCE(d.cantidad_equivalente_real, d.cantidad),0) costo " &
        "  FROM ven_documentos_detalle d " &
        " INNER JOIN ven_documentos doc ON doc.id=d.documento_id " &
        " INNER JOIN ven_tipos_documento t ON t.id=doc.tipo_documento_id " &
        " INNER JOIN cat_articulos a ON a.id=d.articulo_id " &
        " WHERE t.genero='COMPRA' AND t.afecta_inventario=true AND doc.estatus<>'CANCELADO' " &
        "   AND doc.proveedor_id IS NOT NULL AND d.cantidad>0 AND doc.total>=0 "

    Private Const SqlParesDeDocumento As String = "SELECT DISTINCT d2.articulo_id, doc2.proveedor_id " &
        "FROM ven_documentos_detalle d2 " &
        " INNER JOIN ven_documentos doc2 ON doc2.id=d2.documento_id " &
        "WHERE doc2.id=@doc AND doc2.proveedor_id IS NOT NULL"

    ''' <summary>
    ''' Prepends three CTEs to a caller's statement: pares is the given pair set, c is every
    ''' qualifying purchase of those pairs with no date or branch limit, and par aggregates per
    ''' pair. The LEFT JOIN keeps pairs with no purchase left, giving n=0 with NULL dates, cost and
    ''' primer_doc. costo is the newest positive unit cost, rounded to 6 places, so if doc 10 had
    ''' cost 5 and the later doc 12 had cost 0, costo is 5.
    ''' </summary>
    Private Function CtePares(paresSql As String) As String
        Return "WITH pares AS (" & paresSql & "), " &
               "c AS (" & SqlCompras & " AND (d.articulo_id, doc.proveedor_id) IN (SELECT articulo_id, proveedor_id FROM pares)), " &
               "par AS (SELECT p.articulo_id, p.proveedor_id, COUNT(DISTINCT c.doc_id) n, MIN(c.fecha) pri, MAX(c.fecha) ult, " &
               "               ROUND((ARRAY_AGG(c.costo ORDER BY c.fecha DESC, c.doc_id DESC) FILTER (WHERE c.costo>0))[1], 6) costo, " &
               "               (ARRAY_AGG(c.doc_id ORDER BY c.fecha, c.doc_id))[1] primer_doc " &
               "          FROM pares p LEFT JOIN c ON c.articulo_id=p.articulo_id AND c.proveedor_id=p.proveedor_id " &
               "         GROUP BY p.articulo_id, p.proveedor_id) "
    End Function

    ''' <summary>
    ''' Inserts a non-principal, active link for each pair with at least one purchase; ON CONFLICT
    ''' DO NOTHING leaves any existing link and its origin untouched. A positive documentoFijo is
    ''' stamped on every new row, otherwise each row gets its pair's first purchase document.
    ''' Returns the number of rows inserted; parametros must bind whatever paresSql uses.
    ''' </summary>
    Private Function AsignarPares(cn As NpgsqlConnection, tx As NpgsqlTransaction, paresSql As String, parametros As Action(Of NpgsqlCommand), origen As String, documentoFijo As Long) As Integer
        Dim sql As String = CtePares(paresSql) &
            "INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal, activo, origen, asignado_en, documento_id) " &
            "SELECT articulo_id, proveedor_id, FALSE, TRUE, @origen, CURRENT_TIMESTAMP, " &
            "CASE WHEN @fijo>0 THEN @fijo ELSE primer_doc END " &
            "  FROM par WHERE n>0 " &
            "ON CONFLICT (articulo_id, proveedor_id) DO NOTHING"
        Using c As New NpgsqlCommand(sql, cn, tx)
            parametros(c)
            c.Parameters.AddWithValue("@origen", origen)
            c.Parameters.AddWithValue("@fijo", documentoFijo)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Copies count, first and last dates, and last cost onto existing links of the pairs, touching
    ''' only rows whose values differ; IS DISTINCT FROM treats two NULLs as equal. Returns the rows
    ''' actually changed. A pair with no purchases left gets compras 0 and NULL dates and cost.
    ''' </summary>
    Private Function ActualizarEstadisticas(cn As NpgsqlConnection, tx As NpgsqlTransaction, paresSql As String, parametros As Action(Of NpgsqlCommand)) As Integer
        Dim sql As String = CtePares(paresSql) &
            "UPDATE cat_articulo_proveedores ap SET compras=par.n, primera_compra=par.pri, ultima_compra=par.ult, ultimo_costo=par.costo " &
            "  FROM par WHERE ap.articulo_id=par.articulo_id AND ap.proveedor_id=par.proveedor_id " &
            "   AND (ap.compras IS DISTINCT FROM par.n OR ap.primera_compra IS DISTINCT FROM par.pri " &
            "        OR ap.ultima_compra IS DISTINCT FROM par.ult OR ap.ultimo_costo IS DISTINCT FROM par.costo)"
        Using c As New NpgsqlCommand(sql, cn, tx)
            parametros(c)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Runs inside the purchase's own transaction; the savepoint lets this step be undone alone so
    ''' the caller's transaction stays usable, and errors are logged, not rethrown. Assignment
    ''' depends on a setting, statistics are always refreshed.
    ''' </summary>
    Friend Sub AlRegistrarCompra(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        Dim f As String = Nothing
        tx.Save("prov_compra")
        Try
            Dim p As Action(Of NpgsqlCommand) = Sub(c) c.Parameters.AddWithValue("@doc", documentoId)
            ' Sin origen "manual": cuando el captura palomea un proveedor conserva ese origen
            ' (ON CONFLICT DO NOTHING); el automático solo rellena los huecos.
            If CasillaEncendida(ClaveAsignarAlComprar, True) Then AsignarPares(cn, tx, SqlParesDeDocumento, p, OrigenAutomatico, documentoId)
            ActualizarEstadisticas(cn, tx, SqlParesDeDocumento, p)
            tx.Release("prov_compra")
        Catch ex As Exception
            tx.Rollback("prov_compra")
            f = ex.Message
        End Try
        ' The log call sits outside the Try, so an exception from logging itself reaches the
        ' caller.
        If f IsNot Nothing Then Bitacora.RegistrarBitacora("ERROR_ASIGNAR_PROVEEDOR", "documentos", documentoId, f)
    End Sub

    ''' <summary>
    ''' Deletes links that this document's pairs no longer justify, then refreshes statistics of the
    ''' links that remain. A link goes only if it is not principal, its origin is automatic or
    ''' historic (or the remove-manual setting is on), and no qualifying purchase of the pair
    ''' remains. That last check still counts this document unless its estatus is already CANCELADO
    ''' when this runs.
    ''' </summary>
    Friend Sub AlCancelarCompra(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        Dim f As String = Nothing
        tx.Save("prov_cancela")
        Try
            Dim p As Action(Of NpgsqlCommand) = Sub(c) c.Parameters.AddWithValue("@doc", documentoId)
            Dim sql As String = "DELETE FROM cat_articulo_proveedores ap USING (" & SqlParesDeDocumento & ") p " &
                " WHERE ap.articulo_id=p.articulo_id AND ap.proveedor_id=p.proveedor_id AND NOT ap.es_principal " &
                "   AND (ap.origen IN ('automatico','automatico-historico') OR @manuales) " &
                "   AND NOT EXISTS (SELECT 1 FROM (" & SqlCompras & " AND d.articulo_id=p.articulo_id AND doc.proveedor_id=p.proveedor_id) v)"
            Using c As New NpgsqlCommand(sql, cn, tx)
                p(c)
                c.Parameters.AddWithValue("@manuales", CasillaEncendida(ClaveQuitarManuales, False))
                c.ExecuteNonQuery()
            End Using
            ' A surviving link, such as a principal one whose only purchase was this document,
            ' ends with compras 0 and NULL dates.
            ActualizarEstadisticas(cn, tx, SqlParesDeDocumento, p)
            tx.Release("prov_cancela")
        Catch ex As Exception
            tx.Rollback("prov_cancela")
            f = ex.Message
        End Try
        If f IsNot Nothing Then Bitacora.RegistrarBitacora("ERROR_QUITAR_PROVEEDOR", "documentos", documentoId, f)
    End Sub

    ''' <summary>
    ''' An explicitly decided value wins, then the catalog's factory value, then defecto when the
    ''' key is not in the catalog.
    ''' </summary>
    Private Function CasillaEncendida(clave As String, defecto As Boolean) As Boolean
        Dim respondida As Boolean
        If CasillasInicialesPos.ValoresDecididos().TryGetValue(clave, respondida) Then Return respondida
        Dim c = CasillasInicialesPos.Catalogo().FirstOrDefault(Function(x) x.Clave = clave)
        Return If(c Is Nothing, defecto, c.Fabrica)
    End Function

    Private Function Alcance(sucursalId As Integer) As String
        Return Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) &
               Sesion.FragmentoFiltroSucursales("doc.sucursal_id") &
               If(sucursalId > 0, " AND doc.sucursal_id=@suc", "")
    End Function

    ''' <summary>
    ''' Only the pair selection is limited by date and scope; the statistics CtePares computes for
    ''' these pairs cover every purchase of each pair.
    ''' </summary>
    Private Function ParesDelPeriodo(sucursalId As Integer) As String
        Return "SELECT DISTINCT articulo_id, proveedor_id FROM (" & SqlCompras &
               " AND doc.fecha>=@desde" & Alcance(sucursalId) & ") x"
    End Function

    ''' <summary>
    ''' Counts active articles of the session company that have no active link; an inactive link
    ''' does not count as a supplier.
    ''' </summary>
    Private Function SinProveedor(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer
        Using c As New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulos a WHERE a.activo=true" &
            Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) &
            " AND NOT EXISTS (SELECT 1 FROM cat_articulo_proveedores x WHERE x.articulo_id=a.id AND x.activo)", cn, tx)
            Return Convert.ToInt32(c.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' A missing desde defaults to one year before today, without a time part. Both preview and
    ''' apply run the same reads in one transaction, which a preview rolls back.
    ''' </summary>
    Public Function Regenerar(desde As Date?, sucursalId As Integer, aplicar As Boolean) As RegeneracionProveedoresDTO
        Dim periodo As Date = If(desde, Date.Today.AddYears(-1)).Date
        Dim r As New RegeneracionProveedoresDTO With {.Desde = periodo, .SucursalId = sucursalId,
                                                      .Aplicado = aplicar, .Tope = TopeDetalle}
        Dim paresSql As String = ParesDelPeriodo(sucursalId)
        Dim p As Action(Of NpgsqlCommand) = Sub(c)
                                                c.Parameters.AddWithValue("@desde", periodo)
                                                If sucursalId > 0 Then c.Parameters.AddWithValue("@suc", sucursalId)
                                            End Sub

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    r.ArticulosSinProveedorAntes = SinProveedor(cn, tx)

                    Dim detalle As New List(Of ParProveedorCompraDTO)
                    Dim factorCache As New Dictionary(Of Integer, ImpuestosPos.FactorImpuestos)

                    ' Detalle: par por par, los pares nuevos primero, cada uno
                    ' con su última compra. Solo guardamos los primeros TopeDetalle; los
                    ' contadores se calculan sobre todos.
                    Dim sql As String = CtePares(paresSql) &
                        "SELECT par.articulo_id, a.codigo::text, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), par.proveedor_id, " &
                        "       COALESCE(pr.codigo::text,''), COALESCE(pr.nombre,''), par.n, par.pri, par.ult, par.costo, " &
                        "       (ap.id IS NULL) nuevo, NOT EXISTS (SELECT 1 FROM cat_articulo_proveedores x WHERE x.articulo_id=par.articulo_id) sin_prov " &
                        "  FROM par INNER JOIN cat_articulos a ON a.id=par.articulo_id INNER JOIN cat_proveedores pr ON pr.id=par.proveedor_id " &
                        "  LEFT JOIN cat_articulo_proveedores ap ON ap.articulo_id=par.articulo_id AND ap.proveedor_id=par.proveedor_id " &
                        " WHERE par.n>0 ORDER BY (ap.id IS NULL) DESC, par.n DESC, a.codigo"

                    ' Articles that would gain their first link; a set, so an article with two new
                    ' suppliers counts once.
                    Dim ceroAUno As New HashSet(Of Integer)
                    Dim porProveedor As New Dictionary(Of Integer, ProveedorRegeneracionDTO)

                    ' Columns by position: 0 article id, 1 code, 2 short name or description, 3
                    ' supplier id, 4-5 supplier code and name, 6 purchase count (bigint from
                    ' COUNT, hence GetInt64), 7-9 first date, last date and cost, 10 no link for
                    ' the pair, 11 the article has no link at all, active or not.
                    Using c As New NpgsqlCommand(sql, cn, tx)
                        p(c)
                        Using dr = c.ExecuteReader(CommandBehavior.Default)
                            While dr.Read()
                                Dim nuevo As Boolean = dr.GetBoolean(10)
                                r.ParesComprados += 1
                                Dim provId As Integer = dr.GetInt32(3)

                                Dim pr As ProveedorRegeneracionDTO = Nothing
                                If Not porProveedor.TryGetValue(provId, pr) Then
                                    pr = New ProveedorRegeneracionDTO With {.ProveedorId = provId,
                                                                            .Codigo = dr.GetString(4), .Nombre = dr.GetString(5)}
                                    porProveedor(provId) = pr
                                End If
                                If nuevo Then
                                    r.ParesNuevos += 1 : pr.ParesNuevos += 1
                                    If dr.GetBoolean(11) Then ceroAUno.Add(dr.GetInt32(0))
                                Else
                                    r.ParesYaAsignados += 1 : pr.ParesYaAsignados += 1
                                End If

                                ' Counting above runs for every row; only this list stops growing
                                ' at the cap.
                                If detalle.Count < TopeDetalle Then
                                    detalle.Add(New ParProveedorCompraDTO With {
                                        .ArticuloId = dr.GetInt32(0), .ArticuloCodigo = dr.GetString(1), .Articulo = dr.GetString(2),
                                        .ProveedorId = provId, .ProveedorCodigo = dr.GetString(4), .Proveedor = dr.GetString(5),
                                        .Compras = Convert.ToInt32(dr.GetInt64(6)),
                                        .PrimeraCompra = If(dr.IsDBNull(7), CType(Nothing, Date?), dr.GetDateTime(7)),
                                        .UltimaCompra = If(dr.IsDBNull(8), CType(Nothing, Date?), dr.GetDateTime(8)),
                                        .UltimoCosto = If(dr.IsDBNull(9), CType(Nothing, Decimal?), dr.GetDecimal(9)),
                                        .Nuevo = nuevo})
                                End If
                            End While
                        End Using
                    End Using

                    r.DetalleTopado = r.ParesComprados > TopeDetalle
                    r.ArticulosDeCeroAUno = ceroAUno.Count

                    ' Último costo neto: del IVA e IEPS del artículo.
                    For Each fila In detalle
                        ' Pairs whose purchases all had zero or NULL cost keep NULL and are
                        ' skipped. The factor is fetched once per article and cached because an
                        ' article can appear with several suppliers; only rows in the capped
                        ' detail are converted.
                        If fila.UltimoCosto Is Nothing Then Continue For
                        Dim f As ImpuestosPos.FactorImpuestos = Nothing
                        If Not factorCache.TryGetValue(fila.ArticuloId, f) Then f = ImpuestosPos.FactorArticulo(cn, tx, fila.ArticuloId) : factorCache(fila.ArticuloId) = f
                        fila.UltimoCosto = f.NetoUnitario(fila.UltimoCosto.Value)
                    Next
                    r.Detalle = detalle
                    ' Suppliers with the most new pairs come first, ties ordered by name.
                    r.PorProveedor = porProveedor.Values.OrderByDescending(Function(x) x.ParesNuevos).ThenBy(Function(x) x.Nombre).ToList()

                    If aplicar Then
                        ' With documentoFijo 0 each new link records its pair's first purchase
                        ' document. The logged and reported ParesNuevos comes from the read above,
                        ' not from this insert's return value.
                        AsignarPares(cn, tx, paresSql, p, OrigenHistorico, 0L)
                        r.ParesConEstadisticasActualizadas = ActualizarEstadisticas(cn, tx, paresSql, p)
                        r.ArticulosSinProveedorDespues = SinProveedor(cn, tx)
                        tx.Commit()
                        Bitacora.RegistrarBitacora("REGENERAR_PROVEEDORES", "cat_articulo_proveedores", 0, "Desde " & periodo.ToString("yyyy-MM-dd") & ": " & r.ParesNuevos & " pares nuevos, " & r.ArticulosDeCeroAUno & " articulos de 0 a 1 proveedor")
                    Else
                        ' Preview estimate, e.g. 120 unlinked articles before and 15 gaining a
                        ' first supplier give 105.
                        r.ArticulosSinProveedorDespues = r.ArticulosSinProveedorAntes - r.ArticulosDeCeroAUno
                        tx.Rollback()
                    End If
                Catch
                    ' Any failure rolls back and rethrows; unlike the document hooks, nothing is
                    ' logged here.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
        Return r
    End Function

End Module

''' <summary>
''' Report returned by Regenerar for both preview and applied runs.
''' </summary>
Public Class RegeneracionProveedoresDTO
    Public Property Desde As Date
    Public Property SucursalId As Integer
    Public Property Aplicado As Boolean
    ' Lo que el periodo mandó: compras al proveedor agrupado por artículo + proveedor.
    Public Property ParesComprados As Integer
    ''' <summary>
    ''' A pair is new when no link existed for it at read time; ParesNuevos plus ParesYaAsignados
    ''' always equals ParesComprados.
    ''' </summary>
    Public Property ParesNuevos As Integer
    Public Property ParesYaAsignados As Integer
    Public Property ArticulosDeCeroAUno As Integer
    Public Property ArticulosSinProveedorAntes As Integer
    ''' <summary>
    ''' Measured again after the writes when applied; in a preview it is the before count minus
    ''' ArticulosDeCeroAUno.
    ''' </summary>
    Public Property ArticulosSinProveedorDespues As Integer
    ''' <summary>
    ''' Filled only when applied; stays 0 in a preview.
    ''' </summary>
    Public Property ParesConEstadisticasActualizadas As Integer
    Public Property PorProveedor As New List(Of ProveedorRegeneracionDTO)
    ''' <summary>
    ''' At most Tope rows, new pairs first, then by purchase count; DetalleTopado tells whether rows
    ''' were left out.
    ''' </summary>
    Public Property Detalle As New List(Of ParProveedorCompraDTO)
    Public Property DetalleTopado As Boolean
    Public Property Tope As Integer
End Class

''' <summary>
''' Per-supplier tally of the pairs in one report, keyed by supplier id while it is built.
''' </summary>
Public Class ProveedorRegeneracionDTO
    Public Property ProveedorId As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property ParesNuevos As Integer
    Public Property ParesYaAsignados As Integer
End Class

Public Class AplicarRegeneracionProveedoresRequestDTO
    Public Property Desde As Date?
    Public Property SucursalId As Integer
End Class
