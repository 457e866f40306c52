' Finds purchase lines entered in an article's base unit but priced like its alternate (bulk)
' unit, and moves them to the alternate unit together with the inventory movements and costs that
' depend on them. One detection query uses two shared boolean expressions to sort each line into a
' case. Either the kardex already entered in base units, so only the unit label changes, or the
' line looks imported, so only costs change. Otherwise both the entry's quantity and its cost are
' rescaled. Correction runs in one transaction: it locks and rechecks the lines, rewrites them,
' runs one cost recalculation per article, logs every change and commits only when Aplicar is set,
' so without it the same code acts as a preview.
Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql

Public Module CorreccionUnidadCompraPos

    ''' <summary>
    ''' Entity name passed with the batch key when an authorization token is consumed, so a token is
    ''' tied to this kind of correction.
    ''' </summary>
    Public Const EntidadFicha As String = "inv_unidad_compra"

    ' La llave de la ficha que autoriza un lote: el conjunto de renglones, sin
    ' repetir y ordenado, asi que el mismo lote da siempre la misma llave.
    Public Function LlaveFicha(detalleIds As IEnumerable(Of Long)) As String
        ' Null input is treated as empty, and duplicates are removed and ids sorted before
        ' joining. For example, {5, 3, 5} and {3, 5} both become "3,5" and so get the same key.
        Dim unidos As String = String.Join(",", (From x In If(detalleIds, Enumerable.Empty(Of Long)()).Distinct() Order By x))
        Using hasher = SHA1.Create()
            ' The SHA-1 of the joined ids is turned into hex with the dashes removed, and only its
            ' first 30 of 40 characters are kept after the "CU" prefix, giving a 32-character key.
            Return "CU" & BitConverter.ToString(hasher.ComputeHash(Encoding.UTF8.GetBytes(unidos))).Replace("-", "").Substring(0, 30)
        End Using
    End Function

    ''' <summary>
    ''' Veces el precio de venta base a partir de las cuales el costo de un renglon
    ''' capturado en la unidad base se toma por precio de bulto.
    ''' </summary>
    Public Const UmbralVeces As Decimal = 1.9D

    ''' <summary>
    ''' Boolean SQL expression shared by the detector and by CorregirEn. It is true when the note
    ''' starts with "Reconstruido de" or contains "importad", or when the row was created more than
    ''' two days after the document date. For example, a document dated the 1st and created on the
    ''' 4th gives 4 &gt; 1 + 2, so it is true.
    ''' </summary>
    Private Const SqlImportado As String =
        "(COALESCE(d.observaciones,'') ILIKE 'Reconstruido de%' OR " &
        "COALESCE(d.observaciones,'') ILIKE '%importad%' OR " &
        "d.created_at::date > d.fecha::date + 2)"

    ' El kardex ya entro en la unidad base: hay una entrada del mismo documento y
    ' articulo por la cantidad capturada multiplicada por el factor.
    Private Const SqlKardexEnBase As String =
        "EXISTS (SELECT 1 FROM inv_movimientos_inventario mk " &
        "WHERE mk.documento_id = d.id AND mk.articulo_id = x.articulo_id " &
        "AND mk.naturaleza = 'ENTRADA' AND abs(mk.cantidad - x.cantidad * a.factor_conversion) < 0.001)"

    ''' <summary>
    ''' The column order of this SELECT is what DetectarEn reads by ordinal: column 17 is
    ''' SqlImportado and column 18 is SqlKardexEnBase, so adding or moving a column shifts every
    ''' GetXxx index. The pv CTE takes, per article, the lowest active price of the all-branch
    ''' ranges starting at 1 or below. Articles with no such price drop out through the inner join
    ''' or the precio_base &gt; 0 test. {ALCANCE} is replaced as raw text, and ORDER BY puts rows
    ''' where SqlImportado is false first, as PostgreSQL sorts false before true.
    ''' </summary>
    Private Const SqlSospechosos As String =
        "
WITH pv AS (SELECT r.articulo_id, MIN(r.precio) FILTER (WHERE r.limite_inferior <= 1) AS precio_base
              FROM cat_articulo_precios_rango r WHERE r.activo AND r.sucursal_id IS NULL GROUP BY r.articulo_id)
SELECT x.id, d.id, COALESCE(d.serie,'') || d.folio::text, d.fecha, COALESCE(NULLIF(p.razon_social,''), p.nombre, ''), d.estatus,
       a.id, a.codigo, a.descripcion, x.cantidad, COALESCE(ub.codigo,''), x.precio_unitario, pv.precio_base,
       COALESCE(ua.codigo,''), a.factor_conversion, COALESCE(x.cantidad_devuelta,0), COALESCE(x.cantidad_referenciada,0),
       " & SqlImportado & ", " & SqlKardexEnBase & "
  FROM ven_documentos d
  JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
  JOIN ven_documentos_detalle x ON x.documento_id = d.id
  JOIN cat_articulos a ON a.id = x.articulo_id
  JOIN pv ON pv.articulo_id = a.id
  LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id
  LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
  LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id
 WHERE t.genero = 'COMPRA' AND d.fecha >= @desde AND d.fecha < @hasta
   AND a.unidad_alterna_id IS NOT NULL AND a.factor_conversion > 1
   AND COALESCE(x.unidad_id, a.unidad_base_id) = a.unidad_base_id
   AND pv.precio_base > 0 AND x.precio_unitario / pv.precio_base >= @umbral
   -- solo el documento que METIO la mercancia (la cancelacion de una compra tambien es genero COMPRA)
   AND EXISTS (SELECT 1 FROM inv_movimientos_inventario m WHERE m.documento_id = d.id AND m.articulo_id = a.id AND m.naturaleza = 'ENTRADA')
   -- una compra CANCELADA ya no cuenta para el costo (RecalculoCostoPos, regla 4): no es algo que corregir
   AND d.estatus <> 'CANCELADO'
   {ALCANCE}
 ORDER BY " & SqlImportado & ", d.fecha, d.id, x.renglon"

    ''' <summary>
    ''' Los renglones de compra capturados en la unidad base con un costo de bulto:
    ''' costo de al menos UmbralVeces el precio de venta base, en articulos con unidad
    ''' alterna y factor. Solo el documento que metio la mercancia y que no esta cancelado,
    ''' dentro de las sucursales de la sesion.
    ''' </summary>
    Public Function Detectar(desde As Date, hasta As Date) As List(Of RenglonUnidadSospechosaDTO)
        ' Restricts detection to the session's branches through a filter fragment built on
        ' d.sucursal_id.
        Return DetectarEn(desde, hasta, Sesion.FragmentoFiltroSucursales("d.sucursal_id"))
    End Function

    ' Detector parametrizado: con alcance vacio son todos los renglones (escaner global).
    Private Function DetectarEn(desde As Date, hasta As Date, alcance As String) As List(Of RenglonUnidadSospechosaDTO)
        ' Builds one DTO per suspicious purchase line, read in the query's order.
        Dim salida As New List(Of RenglonUnidadSospechosaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The scope fragment lands right after the last WHERE condition, so an empty string
            ' leaves the query covering every branch.
            Dim sql = SqlSospechosos.Replace("{ALCANCE}", alcance)
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                ' Adding one day and using < in the query makes the range include the whole last
                ' day. For example, hasta = the 31st gives d.fecha < the 1st at 00:00.
                cmd.Parameters.AddWithValue("@hasta", hasta.Date.AddDays(1))
                cmd.Parameters.AddWithValue("@umbral", UmbralVeces)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Every ordinal here must match the SELECT list of SqlSospechosos.
                        Dim r As New RenglonUnidadSospechosaDTO With {.DetalleId = rd.GetInt64(0), .DocumentoId = rd.GetInt64(1),
                            .Folio = rd.GetString(2), .Fecha = rd.GetDateTime(3), .Proveedor = rd.GetString(4), .Estatus = rd.GetString(5),
                            .ArticuloId = rd.GetInt32(6), .Codigo = rd.GetString(7), .Descripcion = rd.GetString(8),
                            .Cantidad = rd.GetDecimal(9), .Unidad = rd.GetString(10), .Costo = rd.GetDecimal(11), .PrecioVenta = rd.GetDecimal(12),
                            .UnidadSugerida = rd.GetString(13), .Factor = rd.GetDecimal(14)}
                        ' Ratio of cost to base sale price shown to the user. For example, cost
                        ' 190 over price 100 gives 1.90, which reaches UmbralVeces and is why the
                        ' row was returned.
                        r.Veces = If(r.PrecioVenta > 0, Math.Round(r.Costo / r.PrecioVenta, 2), 0D)
                        ' Quantity the line would have in base units once read as bulks. For
                        ' example, 2 captured with factor 12 gives 24.
                        r.CantidadCorregida = r.Cantidad * r.Factor
                        ' Rows with returns or with references to other documents are still listed
                        ' but carry a reason that blocks correction. When both apply, the second
                        ' message overwrites the first.
                        If rd.GetDecimal(15) > 0 Then _
                            r.Bloqueo = "Ya tiene devolucion al proveedor: cancela la devolucion primero."
                        If rd.GetDecimal(16) > 0 Then _
                            r.Bloqueo = "Otro documento ya tomo este renglon (aplicacion de orden): corrigelo desde el original."
                        ' Kardex already in base units means only the label needs to change. The
                        ' imported-only case is kept apart from it, so the two flags are never
                        ' both true.
                        r.SoloEtiqueta = rd.GetBoolean(18)
                        r.SoloCosto = rd.GetBoolean(17) AndAlso Not r.SoloEtiqueta
                        salida.Add(r)
                    End While
                End Using
            End Using
        End Using
        Return salida
    End Function

    ''' <summary>
    ''' Corrige sin ficha, en todas las sucursales y fechas, los renglones que no mueven
    ''' la existencia (solo la unidad, o la unidad y el costo) y no tienen bloqueo.
    ''' Con usuarioId &lt;= 0 registra la correccion a nombre del primer usuario activo.
    ''' </summary>
    Public Function CorregirImportados(usuarioId As Integer) As String
        ' When no user is given, the correction is recorded against the active user with the
        ' lowest id.
        If usuarioId <= 0 Then
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", cn)
                    usuarioId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End If
        ' Solo los que se corrigen sin mover la existencia y sin bloqueo.
        Dim validos = (From s In DetectarEn(New Date(1900, 1, 1), Date.Today, "")
                       Where (s.SoloEtiqueta OrElse s.SoloCosto) AndAlso s.Bloqueo = "").ToList()
        ' Returns early without opening a transaction or a recalculation record when nothing
        ' qualifies.
        If validos.Count = 0 Then Return "Compras en la unidad equivocada: ninguna."
        Dim req As New CorregirUnidadCompraRequestDTO With {.DetalleIds = (From s In validos Select s.DetalleId).ToList(), .Aplicar = True,
            .UsuarioId = usuarioId,
            .Motivo = "Importacion: el renglon de compra traia la unidad base con el precio del bulto. Se corrige " &
                      "la unidad del documento y, si el kardex entro con la cantidad capturada, el costo de la entrada; la existencia no se mueve."}
        ' Passes sinFicha = True, so no authorization token is consumed for this batch.
        Dim res = CorregirEn(req, True)
        Return "Compras en la unidad equivocada: " & res.Renglones & " renglon(es) de " & res.Compras & " compra(s) corregidos (" &
               res.SoloEtiqueta & " solo la unidad, " & res.SoloCosto & " la unidad y el costo); registro de recalculo " & res.RecalculoId &
               "; utilidad de lo vendido " & FormatoPos.MonedaConSigno(res.Recalculo.CambioUtilidad) & ". La existencia no se movio."
    End Function

    ''' <summary>
    ''' Pasa los renglones de compra de la unidad base a su unidad alterna y corrige lo
    ''' que eso arrastra: los movimientos de inventario, el costo del renglon y el costo
    ''' del articulo. Sin Aplicar solo calcula el resultado y deshace todo.
    ''' </summary>
    Public Function Corregir(req As CorregirUnidadCompraRequestDTO) As CorreccionUnidadResultadoDTO
        ' The normal path: applying requires a token, checked inside CorregirEn.
        Return CorregirEn(req, False)
    End Function

    Private Function CorregirEn(req As CorregirUnidadCompraRequestDTO, sinFicha As Boolean) As CorreccionUnidadResultadoDTO
        ' An empty or missing selection is rejected before any connection is opened.
        If req Is Nothing OrElse req.DetalleIds Is Nothing OrElse req.DetalleIds.Count = 0 Then Throw New InvalidOperationException("Elige los renglones a corregir.")
        Dim motivo = (If(req.Motivo, "")).Trim()
        ' A reason of at least 5 characters after trimming is required only when applying;
        ' previews may omit it.
        If req.Aplicar AndAlso motivo.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo de la correccion.")
        Dim detIds = req.DetalleIds.Distinct().ToList()
        ' The key is computed from the de-duplicated ids, so a preview and its later application
        ' produce the same key for the token.
        Dim res As New CorreccionUnidadResultadoDTO With {.LlaveFicha = LlaveFicha(detIds)}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' La ficha se consume primero, dentro de la misma transaccion.
                    If req.Aplicar AndAlso Not sinFicha Then _
                        FichasAutorizacionPos.ConsumirOPermiso(cn, tx, req.Ficha, req.UsuarioId,
                            "AJUSTE_COSTO", "invCostoSinClave", EntidadFicha, res.LlaveFicha)
                    ' Se bloquean los renglones y sus documentos y se valida que cada uno
                    ' se pueda pasar a su unidad alterna.
                    Dim lineas As New List(Of Linea)()
                    ' FOR UPDATE OF x, d locks both the lines and their documents until commit or
                    ' rollback, and ORDER BY x.id takes the locks in a fixed order. The same
                    ' detection expressions are re-evaluated here, so the case chosen reflects the
                    ' data at lock time, not what the user saw.
                    Using cmd As New NpgsqlCommand(
                        "SELECT x.id, d.id, d.estatus, a.id, a.codigo, x.cantidad, a.unidad_base_id, a.unidad_alterna_id, a.factor_conversion, t.genero,        " &
                        "x.unidad_id, COALESCE(x.cantidad_devuelta,0), COALESCE(x.cantidad_referenciada,0), " & SqlImportado & ", " & SqlKardexEnBase &
                        " FROM ven_documentos_detalle x JOIN ven_documentos d ON d.id=x.documento_id " &
                        "JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id JOIN cat_articulos a ON a.id=x.articulo_id " &
                        "WHERE x.id = ANY(@ids) ORDER BY x.id FOR UPDATE OF x, d", cn, tx)
                        cmd.Parameters.AddWithValue("@ids", detIds.ToArray())
                        Using rd = cmd.ExecuteReader()
                            While rd.Read()
                                Dim cod As String = rd.GetString(4)
                                ' Each check repeats a detection rule against the locked data; any
                                ' failure aborts the whole batch through the Catch below.
                                If rd.IsDBNull(9) OrElse rd.GetString(9) <> "COMPRA" Then Throw New InvalidOperationException(cod & ": el renglon no es de una compra.")
                                If rd.IsDBNull(7) OrElse rd.GetDecimal(8) <= 1D Then Throw New InvalidOperationException(cod & " no tiene unidad alterna con factor: no hay a que unidad pasarlo.")
                                ' A null unit_id counts as the base unit; only a different
                                ' non-null unit is rejected.
                                If Not rd.IsDBNull(10) AndAlso rd.GetInt32(10) <> rd.GetInt32(6) Then _
                                    Throw New InvalidOperationException(cod & ": el renglon ya no esta en la unidad base.")
                                If rd.GetDecimal(11) > 0 Then Throw New InvalidOperationException(cod & ": el renglon ya tiene devolucion al proveedor; cancelala primero.")
                                If rd.GetDecimal(12) > 0 Then Throw New InvalidOperationException(cod & ": otro documento ya tomo este renglon; corrigelo desde el original.")
                                lineas.Add(New Linea With {.DetalleId = rd.GetInt64(0), .DocumentoId = rd.GetInt64(1), .Estatus = rd.GetString(2),
                                    .ArticuloId = rd.GetInt32(3), .Codigo = cod, .Cantidad = rd.GetDecimal(5),
                                    .UnidadBaseId = rd.GetInt32(6), .UnidadAltId = rd.GetInt32(7), .Factor = rd.GetDecimal(8),
                                    .SoloEtiqueta = rd.GetBoolean(14), .SoloCosto = rd.GetBoolean(13) AndAlso Not rd.GetBoolean(14)})
                            End While
                        End Using
                    End Using
                    ' Fewer rows than ids means some selected lines no longer exist. Duplicates
                    ' were already removed, so the counts are comparable.
                    If lineas.Count <> detIds.Count Then Throw New InvalidOperationException("Algun renglon ya no existe: vuelve a buscar.")
                    ' A recalculation record is opened only when applying. In a preview
                    ' RecalculoId keeps its default and everything is rolled back anyway.
                    If req.Aplicar Then res.RecalculoId = RecalculoCostoPos.AbrirRastro(cn, tx, req.UsuarioId, Date.Today, motivo, "UNIDAD_COMPRA")
                    ' Per article, maps movement id to its new quantity and cost. These maps feed
                    ' one recalculation per article after the loop.
                    Dim AjustesPorArt As New Dictionary(Of Integer, Dictionary(Of Long, AjusteMovimientoRecalculo))()
                    ' Shared by all MovimientoDe calls in this batch, so identical lines of the
                    ' same purchase each claim a different movement.
                    Dim movUsados As New HashSet(Of Long)()
                    Dim cambiosUnidad As New List(Of (Tabla As String, FilaId As Long, ArticuloId As Integer,
                                                      Antes As Decimal, Despues As Decimal))()
                    Dim cambiosCosto As New List(Of (DetalleId As Long, ArticuloId As Integer, Antes As Decimal, Despues As Decimal))()
                    ' Three cases: label only, cost only, or quantity and cost. Only the last two
                    ' add movement adjustments and so trigger a cost recalculation.
                    For Each l In lineas
                        If l.SoloEtiqueta Then
                            ' El kardex ya entro en la unidad base: se pasa el renglon a su unidad alterna,
                            ' se marca la unidad de la entrada y se corrige el costo del renglon.
                            PasarRenglonAAlterna(cn, tx, l.DetalleId, l.UnidadAltId, l.Factor)
                            cambiosUnidad.Add(("ven_documentos_detalle", l.DetalleId, l.ArticuloId, l.UnidadBaseId, l.UnidadAltId))
                            ' Updates every ENTRADA of this document and article whose quantity is
                            ' within 0.001 of Cantidad × Factor. For example, 2 × 12 = 24 matches
                            ' a 24-unit entry, which gets the alternate unit and the captured
                            ' quantity 2. Stock is not touched.
                            Using cmd As New NpgsqlCommand("UPDATE inv_movimientos_inventario SET unidad_id=@u, cantidad_unidad_original=@c " &
                                "WHERE documento_id=@d AND articulo_id=@a AND naturaleza='ENTRADA' AND abs(cantidad - @b) < 0.001", cn, tx)
                                cmd.Parameters.AddWithValue("@u", l.UnidadAltId) : cmd.Parameters.AddWithValue("@c", l.Cantidad)
                                cmd.Parameters.AddWithValue("@d", l.DocumentoId) : cmd.Parameters.AddWithValue("@a", l.ArticuloId)
                                cmd.Parameters.AddWithValue("@b", l.Cantidad * l.Factor)
                                cmd.ExecuteNonQuery()
                            End Using
                            ' After the unit change, the line's own cost is recomputed from its
                            ' amount over the captured quantity.
                            CostoRenglonPorCapturada(cn, tx, l, cambiosCosto)
                            res.SoloEtiqueta += 1
                        ElseIf l.SoloCosto Then
                            ' El kardex entro con la cantidad capturada: la entrada conserva su cantidad y
                            ' su costo se divide entre el factor; el renglon pasa a la unidad alterna y su
                            ' costo se toma de lo capturado.
                            If Not AjustesPorArt.ContainsKey(l.ArticuloId) Then AjustesPorArt(l.ArticuloId) = New Dictionary(Of Long, AjusteMovimientoRecalculo)()
                            ' Looks for the entry whose quantity equals the captured quantity,
                            ' since in this case the kardex took the number as typed.
                            Dim movs = MovimientoDe(cn, tx, l.DocumentoId, l.ArticuloId, "ENTRADA", l.Cantidad, movUsados)
                            If movs Is Nothing Then Throw New InvalidOperationException(l.Codigo & ": no encuentro la entrada de inventario de ese renglon.")
                            ' Keeps the entry's quantity and divides its cost by the factor. For
                            ' example, an entry of 2 at 240 with factor 12 becomes 2 at 20.0000.
                            AjustesPorArt(l.ArticuloId)(movs.Value.MovimientoId) =
                                New AjusteMovimientoRecalculo With {.CantidadNueva = l.Cantidad,
                                    .CostoNuevo = Math.Round(movs.Value.CostoUnitario / l.Factor, 4, MidpointRounding.AwayFromZero)}
                            PasarRenglonAAlterna(cn, tx, l.DetalleId, l.UnidadAltId, l.Factor)
                            cambiosUnidad.Add(("ven_documentos_detalle", l.DetalleId, l.ArticuloId, l.UnidadBaseId, l.UnidadAltId))
                            CostoRenglonPorCapturada(cn, tx, l, cambiosCosto)
                            res.SoloCosto += 1
                        Else
                            ' Default case: the kardex took the captured number as base units, so
                            ' the entry's quantity is multiplied and its cost divided. For
                            ' example, 2 at 240 with factor 12 becomes 24 at 20, which keeps the
                            ' total of 480 while raising stock by 22.
                            If Not AjustesPorArt.ContainsKey(l.ArticuloId) Then AjustesPorArt(l.ArticuloId) = New Dictionary(Of Long, AjusteMovimientoRecalculo)()
                            Dim movs = MovimientoDe(cn, tx, l.DocumentoId, l.ArticuloId, "ENTRADA", l.Cantidad, movUsados)
                            If movs Is Nothing Then Throw New InvalidOperationException(l.Codigo & ": no encuentro la entrada de inventario de ese renglon.")
                            AjustesPorArt(l.ArticuloId)(movs.Value.MovimientoId) =
                                New AjusteMovimientoRecalculo With {.CantidadNueva = l.Cantidad * l.Factor,
                                    .CostoNuevo = Math.Round(movs.Value.CostoUnitario / l.Factor, 4, MidpointRounding.AwayFromZero)}
                            ' El movimiento guarda su unidad y la cantidad capturada.
                            MarcarUnidadMovimiento(cn, tx, movs.Value.MovimientoId, l.UnidadAltId, l.Cantidad)
                            ' Compra cancelada: tambien su salida y los renglones iguales de la cancelacion.
                            If l.Estatus = "CANCELADO" Then
                                ' A cancelled purchase also has a cancellation document whose
                                ' SALIDA must be scaled the same way; otherwise the entry and its
                                ' reversal would no longer cancel each other.
                                Dim canId = CancelacionDe(cn, tx, l.DocumentoId)
                                If canId Is Nothing Then Throw New InvalidOperationException(l.Codigo & ": la compra esta cancelada y no encuentro el documento de su cancelacion.")
                                Dim salMov = MovimientoDe(cn, tx, canId.Value, l.ArticuloId, "SALIDA", l.Cantidad, movUsados)
                                If salMov Is Nothing Then Throw New InvalidOperationException(l.Codigo & ": no encuentro la salida con que se cancelo la compra.")
                                ' Only the quantity is set for the reversing exit; its cost is not
                                ' given here.
                                AjustesPorArt(l.ArticuloId)(salMov.Value.MovimientoId) =
                                    New AjusteMovimientoRecalculo With {.CantidadNueva = l.Cantidad * l.Factor}
                                MarcarUnidadMovimiento(cn, tx, salMov.Value.MovimientoId, l.UnidadAltId, l.Cantidad)
                                ' The matching line of the cancellation document, if any, is moved
                                ' to the alternate unit too, and each change is logged.
                                For Each renId In RenglonesIguales(cn, tx, canId.Value, l.ArticuloId, l.Cantidad, l.UnidadBaseId)
                                    PasarRenglonAAlterna(cn, tx, renId, l.UnidadAltId, l.Factor)
                                    cambiosUnidad.Add(("ven_documentos_detalle", renId, l.ArticuloId, l.UnidadBaseId, l.UnidadAltId))
                                Next
                            End If
                            PasarRenglonAAlterna(cn, tx, l.DetalleId, l.UnidadAltId, l.Factor)
                            cambiosUnidad.Add(("ven_documentos_detalle", l.DetalleId, l.ArticuloId, l.UnidadBaseId, l.UnidadAltId))
                        End If
                    Next
                    ' Un recalculo por articulo, desde el primer movimiento ajustado.
                    For Each par In AjustesPorArt
                        ' Movement ids are used as the starting point: the recalculation for the
                        ' article starts at its lowest adjusted movement id.
                        Dim desde = (From k In par.Value.Keys).Min()
                        ' Runs inside the same transaction with this article's adjustments and the
                        ' caller's kardex and manual-cost options.
                        Dim art = RecalculoCostoPos.RecalcularArticulo(cn, tx, par.Key, desde, par.Value, True, res.RecalculoId, req.ConKardex, req.RespetarCostosManuales)
                        ' If any article cannot be recalculated, the whole batch is rolled back,
                        ' not just that article.
                        If art.Excluido Then Throw New InvalidOperationException(art.Codigo & ": no se puede recalcular su costo. " & art.Motivo)
                        ' Adds warnings to the article result; they do not stop the correction.
                        AvisarAjustesPosteriores(cn, tx, par.Key, desde, art)
                        res.Recalculo.Articulos.Add(art)
                    Next
                    RecalculoCostoPos.Totalizar(res.Recalculo)
                    res.Recalculo.DocumentosSoloEtiqueta = res.SoloEtiqueta
                    res.Renglones = lineas.Count
                    ' Counts distinct purchase documents among the locked lines.
                    res.Compras = (From l In lineas Select l.DocumentoId).Distinct().Count()
                    If req.Aplicar Then
                        If cambiosUnidad.Count > 0 Then
                            ' unnest over parallel arrays inserts one change row per tuple in a
                            ' single statement. The old and new values here are unit ids stored in
                            ' the antes/despues columns.
                            Using cmd As New NpgsqlCommand("INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, fila_id, campo, antes, despues) " &
                                "SELECT @r, v.a, v.t, v.f, 'unidad_id', v.an, v.de FROM unnest(@a, @t, @f, @an, @de) AS v(a, t, f, an, de)", cn, tx)
                                cmd.Parameters.AddWithValue("@r", res.RecalculoId)
                                cmd.Parameters.AddWithValue("@a", cambiosUnidad.Select(Function(x) x.ArticuloId).ToArray())
                                cmd.Parameters.AddWithValue("@t", cambiosUnidad.Select(Function(x) x.Tabla).ToArray())
                                cmd.Parameters.AddWithValue("@f", cambiosUnidad.Select(Function(x) x.FilaId).ToArray())
                                cmd.Parameters.AddWithValue("@an", cambiosUnidad.Select(Function(x) x.Antes).ToArray())
                                cmd.Parameters.AddWithValue("@de", cambiosUnidad.Select(Function(x) x.Despues).ToArray())
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        If cambiosCosto.Count > 0 Then
                            ' Cost changes are logged the same way with campo 'costo_unitario'.
                            ' Only lines whose cost actually changed were added to this list.
                            Using cmd As New NpgsqlCommand("INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, fila_id, campo, antes, despues) " &
                                "SELECT @r, v.a, 'ven_documentos_detalle', v.f, 'costo_unitario', v.an, v.de FROM unnest(@a, @f, @an, @de) AS v(a, f, an, de)", cn, tx)
                                cmd.Parameters.AddWithValue("@r", res.RecalculoId)
                                cmd.Parameters.AddWithValue("@a", cambiosCosto.Select(Function(x) x.ArticuloId).ToArray())
                                cmd.Parameters.AddWithValue("@f", cambiosCosto.Select(Function(x) x.DetalleId).ToArray())
                                cmd.Parameters.AddWithValue("@an", cambiosCosto.Select(Function(x) x.Antes).ToArray())
                                cmd.Parameters.AddWithValue("@de", cambiosCosto.Select(Function(x) x.Despues).ToArray())
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        ' The record id is set on the result before CerrarRastro receives it.
                        res.Recalculo.RecalculoId = res.RecalculoId
                        RecalculoCostoPos.CerrarRastro(cn, tx, res.Recalculo)
                        ' The Aplicado flags are set only after the commit succeeds.
                        tx.Commit()
                        res.Aplicado = True
                        res.Recalculo.Aplicado = True
                    Else
                        ' A preview computes everything, including the recalculation results, and
                        ' then discards every write.
                        tx.Rollback()
                    End If
                Catch
                    ' A failing rollback is swallowed so that the original exception, rethrown
                    ' below, is the one the caller sees.
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
        If res.Aplicado Then
            ' The log entry is written after the commit and outside the transaction, so a failure
            ' here does not undo the correction.
            Bitacora.RegistrarBitacora("CORRECCION_UNIDAD_COMPRA", "inv_recalculos_costo", res.RecalculoId,
                res.Renglones & " renglon(es) de " & res.Compras & " compra(s) pasados a su unidad alterna; " &
                res.Recalculo.MovimientosCambiados & " movimiento(s) y " & res.Recalculo.RenglonesVentaCambiados &
                " renglon(es) de venta recalculados; utilidad " & res.Recalculo.CambioUtilidad.ToString("N2") & ". Motivo: " & motivo)
        End If
        Return res
    End Function


    ''' <summary>El movimiento de inventario del mismo documento/articulo con esa naturaleza y esa cantidad. Los usados no se repiten: renglones identicos en la misma compra no se cruzan entre si.</summary>
    Private Function MovimientoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, articuloId As Integer, naturaleza As String, cantidad As Decimal, usados As HashSet(Of Long)) As (MovimientoId As Long, CostoUnitario As Decimal)?
        ' FOR UPDATE locks every matching movement; the exact-quantity tolerance is 0.000001.
        Using cmd As New NpgsqlCommand("SELECT id, costo_unitario FROM inv_movimientos_inventario WHERE documento_id=@d AND articulo_id=@a AND naturaleza=@n " &
            "AND abs(cantidad - @c) < 0.000001 ORDER BY id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId) : cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@n", naturaleza) : cmd.Parameters.AddWithValue("@c", cantidad)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' HashSet.Add returns False for ids already claimed, so the first unclaimed
                    ' row is returned. For example, two identical 2-piece lines in one purchase
                    ' get movements 10 and 11 in id order.
                    If usados.Add(rd.GetInt64(0)) Then Return (rd.GetInt64(0), rd.GetDecimal(1))
                End While
            End Using
        End Using
        ' Nothing tells the caller no unclaimed movement matched, and the caller then aborts.
        Return Nothing
    End Function

    ''' <summary>El primer documento de cancelacion ligado a una compra que tiene salida de inventario.</summary>
    Private Function CancelacionDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As Long?
        ' Takes the lowest-id document that references the purchase and has at least one SALIDA
        ' movement.
        Using cmd As New NpgsqlCommand("SELECT c.id FROM ven_documentos c WHERE c.documento_referencia_id=@d " &
            "AND EXISTS (SELECT 1 FROM inv_movimientos_inventario m WHERE m.documento_id=c.id AND m.naturaleza='SALIDA') " &
            "ORDER BY c.id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Dim o = cmd.ExecuteScalar()
            ' No row gives Nothing rather than an exception, so the caller can report it in its
            ' own words.
            Return If(o Is Nothing OrElse IsDBNull(o), CType(Nothing, Long?), Convert.ToInt64(o))
        End Using
    End Function

    ''' <summary>El renglon de un documento con el mismo articulo y la misma cantidad, todavia en la unidad base.</summary>
    Private Function RenglonesIguales(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, articuloId As Integer, cantidad As Decimal, unidadBaseId As Integer) As List(Of Long)
        Dim ids As New List(Of Long)()
        ' LIMIT 1 means the list holds zero or one id. A null unit counts as the base unit, so
        ' lines already in another unit are skipped.
        Using cmd As New NpgsqlCommand("SELECT id FROM ven_documentos_detalle WHERE documento_id=@d AND articulo_id=@a " &
            "AND abs(cantidad - @c) < 0.000001 AND COALESCE(unidad_id, @b) = @b ORDER BY id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId) : cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@c", cantidad) : cmd.Parameters.AddWithValue("@b", unidadBaseId)
            Using rd = cmd.ExecuteReader()
                While rd.Read() : ids.Add(rd.GetInt64(0)) : End While
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' El costo de un renglon al precio de lo capturado: su importe (neto o, si no hay,
    ''' el total de la linea) entre la cantidad. Solo se anota si el costo cambio.
    ''' </summary>
    Private Sub CostoRenglonPorCapturada(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         l As Linea, cambiosCosto As List(Of (DetalleId As Long, ArticuloId As Integer, Antes As Decimal, Despues As Decimal)))
        ' The CTE captures the cost before the update, because RETURNING gives only new values for
        ' the updated row. IS DISTINCT FROM skips the update, and so the log entry, when the cost
        ' would not change, including null against null. Lines with zero quantity are never
        ' updated. For example, importe_neto 480 over quantity 2 gives 240.0000, with total_linea
        ' used when importe_neto is null.
        Using cmd As New NpgsqlCommand(
            "WITH v AS (SELECT id, costo_unitario antes FROM ven_documentos_detalle WHERE id=@id) " &
            "UPDATE ven_documentos_detalle dd SET costo_unitario = round(COALESCE(dd.importe_neto, dd.total_linea) / NULLIF(dd.cantidad, 0), 4) " &
            "FROM v WHERE dd.id = v.id AND dd.cantidad <> 0 AND dd.costo_unitario IS DISTINCT FROM " &
            "round(COALESCE(dd.importe_neto, dd.total_linea) / NULLIF(dd.cantidad, 0), 4) RETURNING v.antes, dd.costo_unitario", cn, tx)
            cmd.Parameters.AddWithValue("@id", l.DetalleId)
            Using rd = cmd.ExecuteReader()
                ' No returned row means no change, so nothing is added to the log list.
                If rd.Read() Then cambiosCosto.Add((l.DetalleId, l.ArticuloId, rd.GetDecimal(0), rd.GetDecimal(1)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Changes only the unit and factor on the line; its quantity stays as captured.
    ''' </summary>
    Private Sub PasarRenglonAAlterna(cn As NpgsqlConnection, tx As NpgsqlTransaction, detalleId As Long, unidadAltId As Integer, factor As Decimal)
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET unidad_id=@u, factor_conversion=@f WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@u", unidadAltId) : cmd.Parameters.AddWithValue("@f", factor) : cmd.Parameters.AddWithValue("@id", detalleId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Labels a single movement with the alternate unit and the captured quantity without changing
    ''' its base-unit quantity.
    ''' </summary>
    Private Sub MarcarUnidadMovimiento(cn As NpgsqlConnection, tx As NpgsqlTransaction, movimientoId As Long, unidadAltId As Integer, cantidadCapturada As Decimal)
        Using cmd As New NpgsqlCommand("UPDATE inv_movimientos_inventario SET unidad_id=@u, cantidad_unidad_original=@c WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@u", unidadAltId) : cmd.Parameters.AddWithValue("@c", cantidadCapturada) : cmd.Parameters.AddWithValue("@id", movimientoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lists later movements of this article with the listed type codes and an id above the first
    ''' adjusted movement. Each one becomes a warning on the article result.
    ''' </summary>
    Private Sub AvisarAjustesPosteriores(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer, desdeMov As Long, r As RecalculoArticuloDTO)
        Using cmd As New NpgsqlCommand("SELECT tipo_movimiento, naturaleza, cantidad, fecha FROM inv_movimientos_inventario " &
            "WHERE articulo_id=@a AND id > @d AND tipo_movimiento = ANY(@t) ORDER BY id", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@d", desdeMov)
            cmd.Parameters.AddWithValue("@t", {"IE0201", "IS0201", "IE0301", "IS0301"})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    r.Avisos.Add("Despues de la compra hubo " & If(rd.GetString(1) = "ENTRADA", "una entrada", "una salida") & " por ajuste (" &
                        rd.GetString(0) & ") de " & rd.GetDecimal(2).ToString("#,##0.####") & " el " &
                        rd.GetDateTime(3).ToString(FormatoPos.FormatoFecha) & ": si fue para cuadrar este error, la correccion lo duplicaria.")
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Snapshot of a locked line read in CorregirEn; it carries the case flags computed at lock
    ''' time, with SoloCosto false whenever SoloEtiqueta is true.
    ''' </summary>
    Private Class Linea
        Public DetalleId As Long
        Public DocumentoId As Long
        Public Estatus As String
        Public ArticuloId As Integer
        Public Codigo As String
        Public Cantidad As Decimal
        Public UnidadBaseId As Integer
        Public UnidadAltId As Integer
        Public Factor As Decimal
        Public SoloEtiqueta As Boolean
        Public SoloCosto As Boolean
    End Class

End Module
