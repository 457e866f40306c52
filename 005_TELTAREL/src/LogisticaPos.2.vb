' Cancels workshop orders and serves read-only queries over them: an order list, the detail lines
' of one order, and the remaining useful life of parts installed on a vehicle. CancelarOrdenTaller
' locks the order row and branches on whether the order has an exit document. An order without one
' is only flagged CANCELADA. An order with one gets a new cancellation document that points back
' to the exit document, plus inventory re-entries, the voided exit document, a reversed supplier
' charge and the flagged order, all in one transaction. The query functions each open their own
' connection and rebuild their figures from the order tables on every call.
Imports Npgsql

Partial Public Module LogisticaPos

    ' ======================================================
    '  B) LOGISTICA - ORDENES DE TALLER
    '  Las salidas usan el motor documental (ven_documentos).
    ' ======================================================

    ''' <summary>Cancelacion de una orden de taller.
    ''' Orden ABIERTA (sin documento_salida_id) -> solo marca cancelada.
    ''' Con consumo: genera un documento de cancelacion que referencia al
    ''' documento salida, revierte inventario de cada refaccion, cancela el
    ''' documento salida y revierte el proveedor (CxP) si aplica.
    ''' Retorna 0 si fue abierta; si fue liquidada retorna el id del documento
    ''' de cancelacion generado.</summary>
    Public Function CancelarOrdenTaller(ordenId As Integer,
                                        usuarioId As Integer,
                                        motivo As String) As Long
        ' Everything from the row lock to the final status update shares this connection and
        ' transaction, so a failure at any step undoes the document, inventory, CxP and order
        ' changes together.
        Using conn = Conexion.ObtenerConexion
            conn.Open()
            Using tx = conn.BeginTransaction()
                Try
                    Dim sucursalId As Integer
                    Dim almacenRefId As Integer
                    Dim estatus As String
                    Dim docSalidaId As Long = 0
                    Dim tipoDocId As Integer = 0
                    Dim tipoDocCodigo As String = ""
                    Dim cxpId As Long? = Nothing

                    ' Detectar estado y datos de negocio
                    Using cmd As New NpgsqlCommand(
                        "SELECT o.sucursal_id, o.almacen_refacciones_id, o.estatus, " &
                        "o.documento_salida_id, td.id, td.codigo, o.documento_cxp_id " &
                        "FROM log_ordenes_taller o " &
                        "LEFT JOIN ven_documentos d ON d.id=o.documento_salida_id " &
                        "LEFT JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                        "WHERE o.id=@id FOR UPDATE OF o", conn)
                        ' FOR UPDATE OF o locks only the order row, not the joined document rows.
                        ' Two cancellations of the same order therefore run one after the other,
                        ' and the second one reads CANCELADA.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then
                                Throw New InvalidOperationException("Orden de taller no encontrada.")
                            End If
                            sucursalId = dr.GetInt32(0)
                            almacenRefId = dr.GetInt32(1)
                            estatus = dr.GetString(2)
                            ' Nulls become 0, "" or Nothing. docSalidaId = 0 is the marker for an
                            ' open order below. Type id and code are empty whenever the order has
                            ' no exit document, because they come through LEFT JOINs.
                            docSalidaId = If(dr.IsDBNull(3), 0, dr.GetInt64(3))
                            tipoDocId = If(dr.IsDBNull(4), 0, dr.GetInt32(4))
                            tipoDocCodigo = If(dr.IsDBNull(5), "", dr.GetString(5))
                            cxpId = If(dr.IsDBNull(6), CType(Nothing, Long?), dr.GetInt64(6))
                        End Using
                    End Using

                    ' This check runs before the branch, so both the open and the liquidated path
                    ' refuse a second cancellation.
                    If estatus = "CANCELADA" Then Throw New InvalidOperationException("La orden ya estaba cancelada.")

                    ' --- Orden abierta: no existe consumo aun ---
                    If docSalidaId = 0 Then
                        ' The open path skips the permission check and touches no document,
                        ' inventory or CxP, because nothing was consumed yet.
                        Using cmd As New NpgsqlCommand(
                            "UPDATE log_ordenes_taller SET estatus='CANCELADA' WHERE id=@id", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", ordenId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' RegistrarBitacora is called after Commit and without conn or tx, so the
                        ' log entry is written outside this transaction.
                        tx.Commit()
                        RegistrarBitacora("CANCELAR_ORDEN_TALLER", "ordenes_taller", ordenId,
                                          "Orden abierta (sin consumo). Motivo: " & motivo)
                        ' A return of 0 tells the caller the open path was taken. A real
                        ' cancellation returns the new document id instead.
                        Return 0
                    End If

                    ' --- Orden liquidada: generar documento de cancelacion ---
                    If Not Sesion.UsuarioTienePermiso(conn, usuarioId, "logOrdenTallerCancelar") Then
                        ' Permission is demanded only here, on the path that creates documents and
                        ' moves inventory.
                        Throw New InvalidOperationException("No tienes permiso para cancelar ordenes de taller.")
                    End If
                    ' The exit document must have no live dependents before it is voided. Its
                    ' type, looked up by code, later decides whether inventory is reversed.
                    MotorDocumentosPos.ExigirSinDependientesVivos(conn, tx, docSalidaId)
                    Dim tipoDoc = MotorDocumentosPos.ObtenerTipoDocumento(conn, tipoDocCodigo, tx)

                    ' Detalle revertir inventario (solo si el tipo afecta inventario)
                    Dim detalles As New List(Of Tuple(Of Integer, Decimal))
                    ' Each tuple is (articulo_id, cantidad). One entry is made per detail line, so
                    ' a repeated article gives repeated entries.
                    Using cmd As New NpgsqlCommand(
                        "SELECT articulo_id, cantidad FROM log_ordenes_taller_detalle WHERE orden_id=@id", conn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                detalles.Add(Tuple.Create(dr.GetInt32(0), dr.GetDecimal(1)))
                            End While
                        End Using
                    End Using

                    ' Crear doc de cancelacion (LIQUIDADO, referencia al documento salida)
                    Dim folioFiscal = DocumentosPos.ObtenerSiguienteFolioGeneral(conn, tx, sucursalId, tipoDocId)
                    Dim nuevoDocId As Long
                    ' INSERT ... SELECT copies type, branch, warehouse and currency from the exit
                    ' document and stores its id as documento_referencia_id. The cancellation
                    ' document is therefore of the same type and is created already LIQUIDADO.
                    Using cmdDoc As New NpgsqlCommand(
                        "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, documento_referencia_id, estatus, observaciones)
SELECT tipo_documento_id, sucursal_id, almacen_id, @folio, @serie, @usr, moneda_id, id, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@docOriginal", conn)
                        cmdDoc.Transaction = tx
                        cmdDoc.Parameters.AddWithValue("@folio", folioFiscal.Item2)
                        cmdDoc.Parameters.AddWithValue("@serie", folioFiscal.Item1)
                        cmdDoc.Parameters.AddWithValue("@usr", usuarioId)
                        cmdDoc.Parameters.AddWithValue("@obs", "Cancelacion orden de taller. Motivo: " & motivo)
                        cmdDoc.Parameters.AddWithValue("@docOriginal", docSalidaId)
                        cmdDoc.ExecuteNonQuery()
                        ' nuevoDocId becomes the document reference on every inventory entry and
                        ' is the value the function returns.
                        nuevoDocId = LastInsertedId(cmdDoc)
                    End Using

                    ' Revertir inventario (entrada, simetrica a cada salida)
                    If tipoDoc.AfectaInventario Then
                        ' Stock goes back to the order's parts warehouse (almacen_refacciones_id)
                        ' at the article's current last cost. For example, a line of 4 units with
                        ' costo_ultimo 150 becomes an entry of 4 at 150 that references
                        ' nuevoDocId.
                        For Each d In detalles
                            Dim costoU As Decimal
                            Using cmd As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@a", conn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@a", d.Item1)
                                ' If the article row is missing, ExecuteScalar returns Nothing,
                                ' which converts to 0. A DBNull cost makes Convert.ToDecimal
                                ' throw, and that rolls back the whole cancellation.
                                costoU = Convert.ToDecimal(cmd.ExecuteScalar())
                            End Using
                            InventarioPos.RegistrarEntrada(conn, tx, d.Item1, almacenRefId, d.Item2, costoU,
                                "CANCELACION_ORDEN_TALLER", nuevoDocId, Nothing,
                                "Cancelacion orden de taller #" & ordenId & ". Motivo: " & motivo,
                                usuarioId, Nothing, Nothing, False, Nothing)
                        Next
                    End If

                    ' Revertir documento salida a CANCELADO
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id", conn)
                        ' The exit document is kept and marked CANCELADO. The new cancellation
                        ' document keeps the link through documento_referencia_id.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", docSalidaId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Revertir CxP si existia
                    If cxpId.HasValue Then
                        ' The supplier charge is reversed only when the order recorded
                        ' documento_cxp_id. It runs in the same transaction, so a failure there
                        ' also undoes the inventory entries.
                        CxPPos.CancelarCargoProveedor(conn, tx, cxpId.Value, usuarioId,
                            "Cancelacion de orden de taller #" & ordenId & ". " & motivo)
                    End If

                    ' Orden a CANCELADA
                    Using cmd As New NpgsqlCommand(
                        "UPDATE log_ordenes_taller SET estatus='CANCELADA' WHERE id=@id", conn)
                        ' The order is flagged last, after every reversal has succeeded inside the
                        ' transaction.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    ' The log text names the reversed charge when there was one. For example,
                    ' motivo "x" with cxpId 42 gives "Motivo: x (CxP 42 revertido)".
                    RegistrarBitacora("CANCELAR_ORDEN_TALLER", "ordenes_taller", ordenId,
                        "Motivo: " & motivo & If(cxpId.HasValue, " (CxP " & cxpId.Value & " revertido)", ""))
                    Return nuevoDocId

                Catch
                    ' The rollback covers every step above, and a bare Throw rethrows the original
                    ' exception unchanged.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' ======================================================
    '  CONSULTAS / REPORTES DE VIDA UTIL
    '  Calculos al vuelo desde las instalaciones registradas en ordenes de taller.
    ' ======================================================

    ''' <summary>Listado de ordenes de taller por fecha con resumen y filtro de estatus.
    ''' estatus: "ABIERTAS" -> todas las no-final; cualquier estatus -> filtra exacto;
    ''' vacio -> todos.</summary>
    Public Function ObtenerOrdenesTaller(vehiculoId As Integer?, estatus As String, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The upper bound is exclusive at @hasta plus one day, so the whole last day is
            ' included even when fecha carries a time. With desde = hasta = day D, the range is [D
            ' 00:00, D+1 00:00). Status is shown with underscores replaced by spaces, and pedido
            ' is 0 when there is no order document.
            Dim sql = "SELECT o.id, o.fecha, v.placa, COALESCE(ch.nombre,'') chofer, o.kilometraje,
COALESCE(o.descripcion_servicio,'') descripcion_servicio, REPLACE(o.estatus,'_',' ') estatus,
COALESCE(p.nombre,'') taller_externo, o.costo_servicio_externo,
COALESCE(o.documento_pedido_id,0) pedido, o.fecha_aplicacion,
COALESCE(o.observaciones,'') observaciones
FROM log_ordenes_taller o
INNER JOIN log_vehiculos v ON v.id=o.vehiculo_id
LEFT JOIN log_choferes ch ON ch.id=o.chofer_id
LEFT JOIN cat_proveedores p ON p.id=o.proveedor_id
WHERE o.fecha >= @desde AND o.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The vehicle filter is optional. Nothing means all vehicles.
            If vehiculoId.HasValue Then sql &= " AND o.vehiculo_id=@veh"
            ' Filtro de estatus: ABIERTAS = todas las no-final (ruteo por NOMBRE);
            ' cualquier otro estatus especifico = match exacto.
            If String.Equals(estatus, "ABIERTAS", StringComparison.OrdinalIgnoreCase) Then
                ' The shared predicate is written against alias "ot.", so it is rewritten to this
                ' query's alias "o." before being appended.
                sql &= " AND " & SqlOrdenTallerOcupa.Replace("ot.", "o.")
                ' Clearing estatus stops the parameter block below from binding @est, which this
                ' branch's SQL does not contain.
                estatus = ""
            ElseIf Not String.IsNullOrWhiteSpace(estatus) Then
                ' The comparison uses the stored status with its underscores, not the
                ' space-separated display form.
                sql &= " AND o.estatus=@est"
            End If
            ' Newest orders come first, and id breaks ties between orders on the same fecha.
            sql &= " ORDER BY o.fecha DESC, o.id DESC"
            Using da As New NpgsqlDataAdapter(sql, conn)
                ' .Date drops any time part, so the bounds always start at midnight.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If vehiculoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@veh", vehiculoId.Value)
                If Not String.IsNullOrWhiteSpace(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Detalle (articulos + vida util) de una orden de taller.</summary>
    Public Function ObtenerDetalleOrdenTaller(ordenId As Integer) As DataTable
        Dim dt As New DataTable
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Lines come back in renglon order. es_vida_util shows as 'Si' only when true; false
            ' or null shows 'No'.
            Using da As New NpgsqlDataAdapter(
                "SELECT renglon, codigo_articulo, descripcion_articulo, cantidad, costo_unitario, " &
                "CASE WHEN es_vida_util=true THEN 'Si' ELSE 'No' END vida_util, " &
                "COALESCE(posicion_vehiculo,'') posicion_vehiculo " &
                "FROM log_ordenes_taller_detalle WHERE orden_id=@id ORDER BY renglon", conn)
                da.SelectCommand.Parameters.AddWithValue("@id", ordenId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Vida util restante por refaccion activa instalada en un vehiculo.
    ''' Calcula desde la ultima instalacion vigente por (articulo, posicion).
    ''' Funciona para cualquier unidad (KM o meses): Consumido = vida_util_valor - Restante.</summary>
    Public Function ObtenerVidaUtilPorVehiculo(vehiculoId As Integer) As List(Of VidaUtilRestanteDTO)
        ' Nota: en PostgreSQL "edad en meses" con meses enteros:
        '   (anios_dif * 12 + meses_dif).
        Dim lst As New List(Of VidaUtilRestanteDTO)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The "latest" subquery finds, per (article, position), the newest installation date
            ' among non-cancelled useful-life lines on this vehicle. The join then keeps only the
            ' lines at that date, so an earlier installation at the same position is replaced by
            ' the newer one. Null positions match through COALESCE to ''. Consumido is kilometres
            ' for unit 'KM'; any other unit, including empty, is counted in whole months from
            ' age(). For example, an install 1 year 2 months ago counts 14.
            Using cmd As New NpgsqlCommand(
                "SELECT d.articulo_id, a.codigo, a.descripcion, d.posicion_vehiculo, " &
                "COALESCE(a.vida_util_unidad,''), COALESCE(a.vida_util_valor,0), d.fecha_instalacion, d.kilometraje_instalacion, " &
                "CASE WHEN a.vida_util_unidad='KM' THEN (v.kilometraje_actual - d.kilometraje_instalacion) " &
                "     ELSE (EXTRACT(YEAR FROM age(CURRENT_DATE, d.fecha_instalacion)) * 12 " &
                "           + EXTRACT(MONTH FROM age(CURRENT_DATE, d.fecha_instalacion)))::int END consumido " &
                "FROM log_ordenes_taller_detalle d " &
                "INNER JOIN log_ordenes_taller o ON o.id=d.orden_id " &
                "INNER JOIN cat_articulos a ON a.id=d.articulo_id " &
                "INNER JOIN log_vehiculos v ON v.id=o.vehiculo_id " &
                "INNER JOIN ( " &
                "    SELECT d2.articulo_id, d2.posicion_vehiculo, MAX(d2.fecha_instalacion) mx " &
                "    FROM log_ordenes_taller_detalle d2 " &
                "    INNER JOIN log_ordenes_taller o2 ON o2.id=d2.orden_id " &
                "    WHERE o2.vehiculo_id=@veh AND d2.es_vida_util=true AND o2.estatus<>'CANCELADA' " &
                "    GROUP BY d2.articulo_id, d2.posicion_vehiculo " &
                ") latest ON latest.articulo_id=d.articulo_id AND COALESCE(latest.posicion_vehiculo,'')=COALESCE(d.posicion_vehiculo,'') " &
                "    AND latest.mx=d.fecha_instalacion " &
                "WHERE o.vehiculo_id=@veh AND d.es_vida_util=true AND o.estatus<>'CANCELADA'", conn)
                cmd.Parameters.AddWithValue("@veh", vehiculoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' vida_util_valor is coalesced to 0 in SQL, so GetDecimal never sees a
                        ' null here.
                        Dim vu As Decimal = dr.GetDecimal(5)
                        ' A null consumido, such as a missing installation mileage, counts as 0.
                        ' Restante can go negative once the part outlives its rating. For example,
                        ' a 50000 KM rating, current 120000 and install 90000 gives 30000 consumed
                        ' and 20000 remaining.
                        Dim cons As Decimal = If(dr.IsDBNull(8), 0D, Convert.ToDecimal(dr.GetValue(8)))
                        lst.Add(New VidaUtilRestanteDTO With {
                            .ArticuloId = dr.GetInt32(0),
                            .CodigoArticulo = dr.GetString(1),
                            .DescripcionArticulo = dr.GetString(2),
                            .PosicionVehiculo = If(dr.IsDBNull(3), "", dr.GetString(3)),
                            .VidaUtilUnidad = dr.GetString(4),
                            .VidaUtilValor = vu,
                            .FechaInstalacion = If(dr.IsDBNull(6), Date.MinValue, dr.GetDateTime(6)),
                            .KilometrajeInstalacion = If(dr.IsDBNull(7), CType(Nothing, Decimal?), dr.GetDecimal(7)),
                            .Consumido = cons,
                            .Restante = vu - cons
                        })
                    End While
                End Using
            End Using
        End Using
        ' The list is empty when the vehicle has no current useful-life installations.
        Return lst
    End Function

End Module
