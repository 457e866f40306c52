' Recomputes the unit cost of sale lines on imported documents from the matching inventory exit
' movement. One transaction builds a temporary pairing table with SqlPares and summarises it into
' a CorreccionVentasImportadasDTO. Only when applying and something changes does it open a
' recalculation trail, log each cost and unit change, update the sale lines, close the trail and
' commit. Corregir goes through the token or permission check, while CorregirImportadas skips it,
' picks a user if none is given and turns the result into a one-line message. A preview or an
' empty result is rolled back.
Imports Npgsql

Public Module CostoVentasImportadasPos

    Public Const EntidadFicha As String = "ven_ventas_importadas"
    Public Const LlaveFicha As String = "VENTAS_IMPORTADAS"

    ''' <summary>
    ''' Lines and SALIDA movements are paired per document and article by rank in id order, and only
    ''' where both sides have the same count, so two lines against three exits pair none. A line is
    ''' relabelled when it is in the base unit, the article has an alternate unit with factor above
    ''' 1, and the exit quantity equals quantity times that factor: quantity 2, factor 12, exit 24
    ''' at cost 3 gives 36. Otherwise, if quantities agree through the line factor, the cost becomes
    ''' exit cost times that factor; if not, it stays null. The table is dropped when the
    ''' transaction ends.
    ''' </summary>
    Private Const SqlPares As String = "
        CREATE TEMP TABLE tmp_vi ON COMMIT DROP AS
        WITH docs AS (SELECT id FROM ven_documentos WHERE COALESCE(observaciones,'') LIKE 'Reconstruido de Kepler %'),
             l AS (SELECT dd.id det, dd.documento_id doc, dd.articulo_id art, dd.cantidad cant, dd.costo_unitario costo,
                          COALESCE(dd.importe_neto, dd.total_linea) neto, COALESCE(NULLIF(dd.factor_conversion,0),1) fl, dd.unidad_id,
                          row_number() OVER (PARTITION BY dd.documento_id, dd.articulo_id ORDER BY dd.id) rn,
                          count(*) OVER (PARTITION BY dd.documento_id, dd.articulo_id) n
                     FROM ven_documentos_detalle dd JOIN docs ON docs.id = dd.documento_id),
             m AS (SELECT mv.documento_id doc, mv.articulo_id art, mv.cantidad mq, mv.costo_unitario mc,
                          row_number() OVER (PARTITION BY mv.documento_id, mv.articulo_id ORDER BY mv.id) rn,
                          count(*) OVER (PARTITION BY mv.documento_id, mv.articulo_id) n
                     FROM inv_movimientos_inventario mv JOIN docs ON docs.id = mv.documento_id WHERE mv.naturaleza = 'SALIDA')
        SELECT l.det, l.doc, l.art, l.cant, l.costo, l.neto, l.fl, l.unidad_id, m.mq, m.mc,
               a.factor_conversion fa, a.unidad_alterna_id alt, a.unidad_base_id base,
               (COALESCE(l.unidad_id, a.unidad_base_id) = a.unidad_base_id AND a.unidad_alterna_id IS NOT NULL AND a.factor_conversion > 1
                AND abs(m.mq - l.cant * a.factor_conversion) < 0.001 AND abs(m.mq - l.cant) >= 0.001) relabel,
               NULL::numeric nuevo
          FROM l JOIN m ON m.doc = l.doc AND m.art = l.art AND m.rn = l.rn AND m.n = l.n
          JOIN cat_articulos a ON a.id = l.art;
        UPDATE tmp_vi SET nuevo = CASE WHEN relabel THEN round(mc * fa, 4)
                                       WHEN abs(mq - cant * fl) < 0.001 THEN round(mc * fl, 4) END;"

    ''' <summary>
    ''' Selects the pairs that will change: a computed cost exists, and either the unit is
    ''' relabelled or the cost differs; IS DISTINCT FROM also treats a null stored cost as
    ''' different.
    ''' </summary>
    Private Const CondicionCambia As String = "nuevo IS NOT NULL AND (relabel OR nuevo IS DISTINCT FROM costo)"

    Public Function Corregir(req As CorregirVentasImportadasRequestDTO) As CorreccionVentasImportadasDTO
        Return CorregirEn(req, False)
    End Function

    ''' <summary>
    ''' When no user id is given, the lowest-id active user signs the trail.
    ''' </summary>
    Public Function CorregirImportadas(usuarioId As Integer) As String
        If usuarioId <= 0 Then
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", cn)
                    usuarioId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End If
        ' Passing sinFicha as True skips the authorization token step.
        Dim r = CorregirEn(New CorregirVentasImportadasRequestDTO() With {
            .Aplicar = True,
            .UsuarioId = usuarioId,
            .Motivo = "Importacion: el costo de cada renglon vendido se toma de su salida del kardex, por la unidad capturada; los bultos anotados en la unidad base pasan a la unidad alterna."}, True)
        ' Renglones counts only changing rows, so zero means there was nothing to change.
        If r.Renglones = 0 Then Return "Costo de las ventas importadas: ya estaba al dia."
        Return "Costo de las ventas importadas: " & r.Renglones.ToString("N0") & " renglon(es) corregidos (" &
            r.UnidadCorregida.ToString("N0") & " eran bultos en la unidad base); utilidad " &
            r.PorcentajeAntes.ToString("N1") & "% -> " & r.PorcentajeDespues.ToString("N1") & "%; registro de recalculo " &
            r.RecalculoId & If(r.SinEmparejar > 0, "; " & r.SinEmparejar.ToString("N0") & " renglon(es) sin salida que emparejar, sin tocar", "") & "."
    End Function

    Private Function CorregirEn(req As CorregirVentasImportadasRequestDTO, sinFicha As Boolean) As CorreccionVentasImportadasDTO
        If req Is Nothing Then Throw New InvalidOperationException("Falta la solicitud.")
        Dim motivo As String = If(req.Motivo, "").Trim()
        ' The reason must reach five characters after trimming only when applying; a preview
        ' accepts an empty one.
        If req.Aplicar AndAlso motivo.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo de la correccion.")
        Dim r As New CorreccionVentasImportadasDTO() With {.LlaveFicha = LlaveFicha}

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The check receives the open transaction and runs before any pairing or
                    ' counting.
                    If req.Aplicar AndAlso Not sinFicha Then
                        FichasAutorizacionPos.ConsumirOPermiso(cn, tx, req.Ficha, req.UsuarioId, "AJUSTE_COSTO", "invCostoSinClave", EntidadFicha, LlaveFicha)
                    End If

                    Using cmd As New NpgsqlCommand(SqlPares, cn, tx)
                        cmd.CommandTimeout = 900
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Emparejados counts every pair, Renglones and Articulos count only changing
                    ' ones, and UnidadCorregida counts the relabelled ones among those. The sums
                    ' cover every pair with a computed cost, comparing old cost times quantity
                    ' with new cost times quantity. The subquery counts lines of marked documents,
                    ' other than COMPRA and GASTO types, that got no pair.
                    Using cmd As New NpgsqlCommand("SELECT count(*), count(*) FILTER (WHERE " & CondicionCambia & "), count(*) FILTER (WHERE " & CondicionCambia & " AND relabel),
                                count(DISTINCT art) FILTER (WHERE " & CondicionCambia & "),
                                COALESCE(sum(neto) FILTER (WHERE nuevo IS NOT NULL), 0),
                                COALESCE(sum(costo * cant) FILTER (WHERE nuevo IS NOT NULL), 0),
                                COALESCE(sum(nuevo * cant) FILTER (WHERE nuevo IS NOT NULL), 0),
                                (SELECT count(*) FROM ven_documentos_detalle dd JOIN ven_documentos d ON d.id = dd.documento_id
                                   JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                                  WHERE COALESCE(d.observaciones,'') LIKE 'Reconstruido de Kepler %' AND COALESCE(td.genero,'') NOT IN ('COMPRA', 'GASTO')
                                    AND NOT EXISTS (SELECT 1 FROM tmp_vi t WHERE t.det = dd.id))
                           FROM tmp_vi", cn, tx)
                        cmd.CommandTimeout = 900
                        Using dr = cmd.ExecuteReader()
                            dr.Read()
                            r.Emparejados = Convert.ToInt32(dr.GetInt64(0))
                            r.Renglones = Convert.ToInt32(dr.GetInt64(1))
                            r.UnidadCorregida = Convert.ToInt32(dr.GetInt64(2))
                            r.Articulos = Convert.ToInt32(dr.GetInt64(3))
                            r.Venta = Math.Round(dr.GetDecimal(4), 2)
                            r.CostoAntes = Math.Round(dr.GetDecimal(5), 2)
                            r.CostoDespues = Math.Round(dr.GetDecimal(6), 2)
                            r.SinEmparejar = Convert.ToInt32(dr.GetInt64(7))
                        End Using
                    End Using

                    ' A preview, or a run with nothing to change, rolls back and returns the
                    ' counts with RecalculoId left at 0; this early return also skips the log
                    ' entry below.
                    If Not req.Aplicar OrElse r.Renglones = 0 Then
                        tx.Rollback()
                        Return r
                    End If

                    r.RecalculoId = RecalculoCostoPos.AbrirRastro(cn, tx, req.UsuarioId, Date.Today, motivo, LlaveFicha)

                    ' Both audit inserts read the old cost and unit from tmp_vi, which the update
                    ' does not modify. A row gets a cost entry only when its price really changes
                    ' and a unit entry only when relabelled, while the update writes the alternate
                    ' unit together with its factor.
                    For Each sql As String In {
                        "INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, fila_id, campo, antes, despues)
                         SELECT @r, art, 'ven_documentos_detalle', det, 'costo_unitario', costo, nuevo FROM tmp_vi WHERE " & CondicionCambia & " AND nuevo IS DISTINCT FROM costo",
                        "INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, fila_id, campo, antes, despues)
                         SELECT @r, art, 'ven_documentos_detalle', det, 'unidad_id', COALESCE(unidad_id, base), alt FROM tmp_vi WHERE " & CondicionCambia & " AND relabel",
                        "UPDATE ven_documentos_detalle dd SET costo_unitario = t.nuevo,
                                unidad_id = CASE WHEN t.relabel THEN t.alt ELSE dd.unidad_id END,
                                factor_conversion = CASE WHEN t.relabel THEN t.fa ELSE dd.factor_conversion END
                           FROM tmp_vi t WHERE dd.id = t.det AND t.nuevo IS NOT NULL AND (t.relabel OR t.nuevo IS DISTINCT FROM t.costo)"}
                        Using cmd As New NpgsqlCommand(sql, cn, tx)
                            cmd.CommandTimeout = 900
                            cmd.Parameters.AddWithValue("@r", r.RecalculoId)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' CambioUtilidad is old cost minus new cost, so a cost drop from 700 to 650
                    ' records a profit gain of 50.
                    RecalculoCostoPos.CerrarRastro(cn, tx, New RecalculoCostoResultadoDTO() With {
                        .RecalculoId = r.RecalculoId,
                        .ArticulosRecalculados = r.Articulos,
                        .RenglonesVentaCambiados = r.Renglones,
                        .RenglonesUnidadCorregida = r.UnidadCorregida,
                        .CambioUtilidad = r.CostoAntes - r.CostoDespues})
                    tx.Commit()
                    r.Aplicado = True
                Catch
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using

        ' Reached only after a commit.
        Bitacora.RegistrarBitacora("CORREGIR_COSTO_VENTAS_IMPORTADAS", EntidadFicha, r.RecalculoId.ToString(),
            r.Renglones & " renglon(es), " & r.UnidadCorregida & " con unidad corregida; utilidad " &
            r.PorcentajeAntes & "% -> " & r.PorcentajeDespues & "%. " & motivo)
        Return r
    End Function

End Module
