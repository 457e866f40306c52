' Records daily vehicle check-ins against a catalog of review points, and registers workshop
' orders that take spare parts out of a warehouse and can charge external labour to a supplier. A
' check-in runs in order: IniciarCheckin opens the header and copies the active review points as
' detail rows, CapturarPuntoCheckin fills those rows one at a time, and CerrarCheckin voids any
' rows still pending and closes the header. Each write that touches several tables runs in one
' transaction on its own connection, is rolled back and rethrown on any error, and is written to
' the audit log only after commit. IniciarCheckin and RegistrarOrdenTaller both move the vehicle's
' odometer forward only. The SQL fragment constants expect the table aliases ot, e, v and c.
Imports Npgsql

Partial Public Module LogisticaPos

    ''' <summary>
    ''' True when the order aliased ot has a status that the status catalog marks as active and not
    ''' final.
    ''' </summary>
    Private Const SqlOrdenTallerOcupa As String = "ot.estatus IN (SELECT codigo FROM log_estatus_orden_taller WHERE activo=true AND es_final=false)"

    ''' <summary>
    ''' Shipment alias e counts while PENDIENTE or EN_RUTA, and also after ENTREGADO when its trip
    ''' type is IDA_VUELTA.
    ''' </summary>
    Private Const CondicionEmbarqueOcupa As String = "(e.estatus IN ('PENDIENTE','EN_RUTA') OR (e.estatus='ENTREGADO' AND e.tipo_viaje='IDA_VUELTA'))"

    ''' <summary>
    ''' True when any carta porte field of vehicle alias v is missing. COALESCE makes NULL and ''
    ''' both count as missing, and a NULL or non-positive year or gross weight also counts.
    ''' </summary>
    Private Const SqlVehiculoCartaPorteIncompleto As String = "(COALESCE(v.config_vehicular_clave,'')='' OR COALESCE(v.permiso_sct_tipo,'')='' OR COALESCE(v.permiso_sct_numero,'')=''  OR COALESCE(v.aseguradora,'')='' OR COALESCE(v.numero_poliza,'')='' OR COALESCE(v.anio,0)<=0 OR COALESCE(v.peso_bruto_vehicular,0)<=0)"

    ''' <summary>
    ''' True when driver alias c lacks RFC, licence number or figure key, or when the trimmed RFC is
    ''' not 12 or 13 characters long. For example, an RFC of "ABC" has length 3 and makes the driver
    ''' incomplete. A NULL RFC is caught by the first COALESCE test.
    ''' </summary>
    Private Const SqlChoferCartaPorteIncompleto As String = "(COALESCE(c.rfc,'')='' OR CHAR_LENGTH(TRIM(c.rfc)) NOT IN (12,13) OR COALESCE(c.licencia_numero,'')='' OR COALESCE(c.tipo_figura_clave,'')='')"

    ' === Check-in del vehiculo (bitacora vehicular diaria) ===
    Public Function IniciarCheckin(vehiculoId As Integer, choferId As Integer, sucursalId As Integer, kilometraje As Decimal, observaciones As String, usuarioId As Integer) As Integer
        ' Returns the new check-in id, which later calls to CapturarPuntoCheckin and CerrarCheckin
        ' need.
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using trans = conn.BeginTransaction()
                Try
                    Dim checkinId As Integer
                    Using cmd As New NpgsqlCommand("INSERT INTO log_checkins_vehiculo (vehiculo_id, chofer_id, sucursal_id, kilometraje, estatus, observaciones, usuario_id) VALUES (@veh,@cho,@suc,@km,'ABIERTO',@obs,@usr)", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@veh", vehiculoId)
                        cmd.Parameters.AddWithValue("@cho", choferId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@km", kilometraje)
                        ' A blank or whitespace-only note is stored as NULL. Any other note is
                        ' trimmed before it is stored.
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.ExecuteNonQuery()
                        ' The header id must be read here because the detail insert that follows
                        ' references it.
                        checkinId = CType(CompatibilidadPg.LastInsertedId(cmd), Integer)
                    End Using
                    ' Clonar el catalogo de puntos activos como renglones del check-in.
                    Using cmd As New NpgsqlCommand("INSERT INTO log_checkins_vehiculo_detalle (checkin_id, punto_revision_id, concepto) SELECT @chk, id, concepto FROM log_puntos_revision WHERE activo=true", conn)
                        ' If no review points are active, no detail rows are copied, but the
                        ' check-in is still created and open.
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@chk", checkinId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The odometer only moves forward. With a current reading of 118500, a
                    ' check-in at 120000 updates it and one at 110000 leaves it alone. A NULL
                    ' current reading makes the comparison NULL, so no row is updated.
                    Using cmd As New NpgsqlCommand("UPDATE log_vehiculos SET kilometraje_actual=@km WHERE id=@veh AND @km > kilometraje_actual", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@km", kilometraje)
                        cmd.Parameters.AddWithValue("@veh", vehiculoId)
                        cmd.ExecuteNonQuery()
                    End Using
                    trans.Commit()
                    ' Logged after commit, so a check-in that was rolled back leaves no audit
                    ' entry. "N0" rounds the kilometres to a whole number with the current
                    ' culture's group separators.
                    Bitacora.RegistrarBitacora("INICIAR_CHECKIN", "checkins_vehiculo", checkinId, "Vehiculo " & vehiculoId & ", km " & kilometraje.ToString("N0"))
                    Return checkinId
                Catch
                    trans.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The update has no status filter. Calling it again overwrites an earlier capture, and an id
    ''' that matches no row changes nothing and raises no error.
    ''' </summary>
    Public Sub CapturarPuntoCheckin(detalleId As Integer, resultado As String, observaciones As String, usuarioId As Integer)
        ' The comparison is exact and case-sensitive, so "bien" is rejected. Only BIEN, MAL and NA
        ' are accepted.
        If resultado <> "BIEN" AndAlso resultado <> "MAL" AndAlso resultado <> "NA" Then Throw New ArgumentException("Resultado invalido: " & resultado)
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("UPDATE log_checkins_vehiculo_detalle SET resultado=@res, observaciones=@obs, estatus='CAPTURADO', usuario_captura_id=@usr, fecha_captura=NOW() WHERE id=@id", conn)
                cmd.Parameters.AddWithValue("@res", resultado)
                cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                cmd.Parameters.AddWithValue("@usr", usuarioId)
                cmd.Parameters.AddWithValue("@id", detalleId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Can run only once per check-in. The header must exist and be ABIERTO, and the status is read
    ''' inside the same transaction that closes it.
    ''' </summary>
    Public Sub CerrarCheckin(checkinId As Integer, usuarioId As Integer)
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using trans = conn.BeginTransaction()
                Try
                    Using cmd As New NpgsqlCommand("SELECT estatus FROM log_checkins_vehiculo WHERE id=@id", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@id", checkinId)
                        Dim estatus As Object = cmd.ExecuteScalar()
                        If estatus Is Nothing Then Throw New InvalidOperationException("Check-in no encontrado.")
                        ' The message shows the current status in lower case, for example "El
                        ' check-in ya esta cerrado."
                        If estatus.ToString() <> "ABIERTO" Then Throw New InvalidOperationException("El check-in ya esta " & estatus.ToString().ToLower() & ".")
                    End Using
                    ' Points that were never captured become ANULADO, so a closed check-in keeps
                    ' no PENDIENTE rows. Rows already captured keep their result.
                    Using cmd As New NpgsqlCommand("UPDATE log_checkins_vehiculo_detalle SET estatus='ANULADO' WHERE checkin_id=@id AND estatus='PENDIENTE'", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@id", checkinId)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New NpgsqlCommand("UPDATE log_checkins_vehiculo SET estatus='CERRADO', fecha_cierre=NOW() WHERE id=@id", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@id", checkinId)
                        cmd.ExecuteNonQuery()
                    End Using
                    trans.Commit()
                    Bitacora.RegistrarBitacora("CERRAR_CHECKIN", "checkins_vehiculo", checkinId, "")
                Catch
                    trans.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Both bounds are whole days. For example, a hasta of the 10th at 17:30 is cut to midnight of
    ''' the 10th, and rows before midnight of the 11th are included.
    ''' </summary>
    Public Function ObtenerCheckins(vehiculoId As Integer?, desde As DateTime, hasta As DateTime) As DataTable
        Dim dt As New DataTable
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' Correlated subqueries count every point of the check-in and the points marked MAL.
            ' The inner joins drop any check-in whose vehicle or driver row is missing.
            Dim sql As String = "SELECT c.id, c.fecha_inicio, v.placa, ch.nombre chofer, c.kilometraje, c.estatus," & vbCrLf & _
                "(SELECT COUNT(*) FROM log_checkins_vehiculo_detalle d WHERE d.checkin_id=c.id) puntos," & vbCrLf & _
                "(SELECT COUNT(*) FROM log_checkins_vehiculo_detalle d WHERE d.checkin_id=c.id AND d.resultado='MAL') puntos_mal" & vbCrLf & _
                "FROM log_checkins_vehiculo c" & vbCrLf & _
                "INNER JOIN log_vehiculos v ON v.id=c.vehiculo_id" & vbCrLf & _
                "INNER JOIN log_choferes ch ON ch.id=c.chofer_id" & vbCrLf & _
                "WHERE c.fecha_inicio >= @desde AND c.fecha_inicio < (@hasta + INTERVAL '1 DAY')"
            ' The vehicle filter is optional. It must be appended together with the @veh parameter
            ' that is added below.
            If vehiculoId.HasValue Then sql &= " AND c.vehiculo_id=@veh"
            ' Newest first. The id breaks ties between check-ins with the same start time.
            sql &= " ORDER BY c.fecha_inicio DESC, c.id DESC"
            Using da As New NpgsqlDataAdapter(sql, conn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If vehiculoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@veh", vehiculoId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns one check-in's points in id order, which is the order in which they were copied from
    ''' the catalog.
    ''' </summary>
    Public Function ObtenerDetalleCheckin(checkinId As Integer) As DataTable
        Dim dt As New DataTable
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' A NULL result or note comes back as '', so callers get a string in place of DBNull
            ' for rows not yet captured.
            Using da As New NpgsqlDataAdapter("SELECT id, concepto, COALESCE(resultado,'') resultado, COALESCE(observaciones,'') observaciones, estatus FROM log_checkins_vehiculo_detalle WHERE checkin_id=@id ORDER BY id", conn)
                da.SelectCommand.Parameters.AddWithValue("@id", checkinId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' === Orden de taller / historial de mantenimiento por vehiculo ===
    Public Function RegistrarOrdenTaller(vehiculoId As Integer, choferId As Integer?, sucursalId As Integer, almacenRefaccionesId As Integer, kilometraje As Decimal, descripcionServicio As String, lineas As List(Of LineaOrdenTallerDTO), observaciones As String, usuarioId As Integer, Optional proveedorId As Integer? = Nothing, Optional costoServicioExterno As Decimal = 0D, Optional aplicarInmediato As Boolean = True, Optional tallerExternoId As Integer? = Nothing, Optional embarqueId As Integer? = Nothing) As Integer
        ' A null list of parts is treated as empty, so an order for external service only needs no
        ' list.
        If lineas Is Nothing Then lineas = New List(Of LineaOrdenTallerDTO)()
        ' An order needs parts, a positive external cost, or both. With no parts and a cost of -5,
        ' this check fails first, before the negative-cost check below.
        If lineas.Count = 0 AndAlso costoServicioExterno <= 0D Then
            Throw New InvalidOperationException("La orden de taller no tiene refacciones ni costo de servicio externo.")
        End If
        If costoServicioExterno < 0D Then Throw New ArgumentException("El costo de servicio externo no puede ser negativo.")
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' The workshop is checked before the transaction starts, and only an active one is
            ' accepted. A linked supplier replaces any proveedorId passed in. If no supplier is
            ' linked, COALESCE yields 0, which is accepted only when there is no external cost.
            If tallerExternoId.HasValue Then
                Using cmd As New NpgsqlCommand("SELECT nombre, COALESCE(proveedor_id,0) FROM log_talleres_externos WHERE id=@id AND activo=true", conn)
                    cmd.Parameters.AddWithValue("@id", tallerExternoId.Value)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        If Not dr.Read Then Throw New InvalidOperationException("Taller externo no encontrado o inactivo.")
                        Dim provDeTaller As Integer = dr.GetInt32(1)
                        If provDeTaller > 0 Then
                            proveedorId = provDeTaller
                        ElseIf costoServicioExterno > 0D Then
                            Throw New InvalidOperationException("El taller externo '" & dr.GetString(0) & "' no tiene proveedor ligado, asi que no se le puede generar la cuenta por pagar. Ligalo en Logistica > Talleres externos.")
                        End If
                    End Using
                End Using
            End If
            ' An external cost needs a supplier, either from the workshop or passed in. This is
            ' what makes proveedorId.Value usable when the CxP is created later.
            If costoServicioExterno > 0D AndAlso Not proveedorId.HasValue Then
                Throw New InvalidOperationException("El servicio externo necesita el taller externo (o el proveedor) al que se le va a deber.")
            End If
            Using trans = conn.BeginTransaction()
                Try
                    ' The permission is checked on the same connection inside the transaction, so
                    ' a denial rolls everything back through the Catch block.
                    If costoServicioExterno > 0D AndAlso Not Sesion.UsuarioTienePermiso(conn, usuarioId, "logTallerServicioExterno") Then
                        ' El servicio externo genera CxP.
                        Throw New InvalidOperationException("No tienes permiso para registrar servicio externo de taller (genera CxP).")
                    End If

                    ' La refaccion se surte; la mano de obra externa no necesita
                    ' producto, nada mas el costo y el proveedor.
                    ValidarAlmacenRefacciones(conn, trans, almacenRefaccionesId, lineas.Count > 0)
                    ' The sucursalId passed in is replaced by the warehouse's branch, so the
                    ' outgoing document, the order and the CxP all use that branch.
                    sucursalId = SucursalDelAlmacen(conn, trans, almacenRefaccionesId)

                    ' Stays 0 when nothing is issued. That stores NULL as documento_salida_id and
                    ' skips the document link.
                    Dim documentoSalidaId As Long = 0
                    ' The outgoing document is created only when the order is applied now and has
                    ' parts. A deferred order records its lines without moving any stock.
                    If aplicarInmediato AndAlso lineas.Count > 0 Then
                        ' Salida de refacciones (LS0201) en el almacen Refacciones.
                        Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(conn, "LS0201", trans)
                        MotorDocumentosPos.ValidarEfectoInventario(tipoDoc)
                        ' Item1 is the series and Item2 the folio, as bound below. The folio
                        ' sequence is per branch, document type and warehouse.
                        Dim serieFolio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(conn, trans, sucursalId, tipoDoc.Id, almacenRefaccionesId)
                        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(conn, trans)
                        ' The document is created directly with status LIQUIDADO. Stock leaves
                        ' through the RegistrarSalida calls that follow.
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs)", conn)
                            cmd.Transaction = trans
                            cmd.Parameters.AddWithValue("@tipo", tipoDoc.Id)
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenRefaccionesId)
                            cmd.Parameters.AddWithValue("@folio", serieFolio.Item2)
                            cmd.Parameters.AddWithValue("@serie", serieFolio.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(descripcionServicio), CType(DBNull.Value, Object), CType(descripcionServicio.Trim(), Object)))
                            cmd.ExecuteNonQuery()
                            documentoSalidaId = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                    End If

                    ' The status depends on how the order is registered. An order applied now is
                    ' APLICADA. A deferred order is EN_TALLER_EXTERNO when it has an external
                    ' workshop, and ABIERTA otherwise.
                    Dim estatus As String = If(aplicarInmediato, "APLICADA", If(tallerExternoId.HasValue, "EN_TALLER_EXTERNO", "ABIERTA"))
                    Dim ordenId As Integer
                    Using cmd As New NpgsqlCommand("INSERT INTO log_ordenes_taller (vehiculo_id, chofer_id, proveedor_id, taller_externo_id, embarque_id, sucursal_id, almacen_refacciones_id, kilometraje, costo_servicio_externo, descripcion_servicio, estatus, documento_salida_id, fecha_aplicacion, observaciones, usuario_id) VALUES (@veh,@cho,@prov,@tallerExt,@emb,@suc,@alm,@km,@costoExt,@desc,@est,@doc,@fapl,@obs,@usr)", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@veh", vehiculoId)
                        cmd.Parameters.AddWithValue("@cho", If(choferId.HasValue, CType(choferId.Value, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@prov", If(proveedorId.HasValue, CType(proveedorId.Value, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@tallerExt", If(tallerExternoId.HasValue, CType(tallerExternoId.Value, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@emb", If(embarqueId.HasValue, CType(embarqueId.Value, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenRefaccionesId)
                        cmd.Parameters.AddWithValue("@km", kilometraje)
                        cmd.Parameters.AddWithValue("@costoExt", costoServicioExterno)
                        cmd.Parameters.AddWithValue("@desc", If(String.IsNullOrWhiteSpace(descripcionServicio), CType(DBNull.Value, Object), CType(descripcionServicio.Trim(), Object)))
                        cmd.Parameters.AddWithValue("@est", estatus)
                        cmd.Parameters.AddWithValue("@doc", If(documentoSalidaId > 0, CType(documentoSalidaId, Object), CType(DBNull.Value, Object)))
                        ' Only an applied order gets an application date. Deferred orders leave it
                        ' NULL.
                        cmd.Parameters.AddWithValue("@fapl", If(aplicarInmediato, CType(DateTime.Now, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.ExecuteNonQuery()
                        ordenId = CType(CompatibilidadPg.LastInsertedId(cmd), Integer)
                    End Using

                    ' Line numbers start at 1 and follow the order of the list.
                    Dim renglon As Integer = 0
                    For Each linea As LineaOrdenTallerDTO In lineas
                        renglon = renglon + 1
                        Dim codigo As String
                        Dim descripcion As String
                        Dim esVidaUtil As Boolean
                        ' The article's code and description are copied into the order line as
                        ' they are at this moment. An unknown article aborts the whole order,
                        ' including the document and the header.
                        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, tiene_vida_util FROM cat_articulos WHERE id=@a", conn)
                            cmd.Transaction = trans
                            cmd.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                                If Not dr.Read Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = dr.GetString(0)
                                descripcion = dr.GetString(1)
                                esVidaUtil = Convert.ToBoolean(dr.GetValue(2))
                            End Using
                        End Using

                        ' Para los articulos de vida util se captura la posicion en
                        ' el vehiculo y el kilometraje y fecha de instalacion.
                        Using cmd As New NpgsqlCommand("INSERT INTO log_ordenes_taller_detalle (orden_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, cantidad, costo_unitario, es_vida_util, posicion_vehiculo, kilometraje_instalacion, fecha_instalacion) VALUES (@o, @r, @art, @cod, @desc, @cant, @costo, @vu, @pos, @kmIns, @fechaIns)", conn)
                            cmd.Transaction = trans
                            cmd.Parameters.AddWithValue("@o", ordenId)
                            cmd.Parameters.AddWithValue("@r", renglon)
                            cmd.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmd.Parameters.AddWithValue("@cod", codigo)
                            cmd.Parameters.AddWithValue("@desc", descripcion)
                            cmd.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmd.Parameters.AddWithValue("@costo", linea.CostoUnitario)
                            cmd.Parameters.AddWithValue("@vu", esVidaUtil)
                            ' A position is stored only for a wear-life article with a non-blank
                            ' position. Otherwise it is NULL.
                            cmd.Parameters.AddWithValue("@pos", If(esVidaUtil AndAlso Not String.IsNullOrWhiteSpace(linea.PosicionVehiculo), CType(linea.PosicionVehiculo.Trim(), Object), CType(DBNull.Value, Object)))
                            ' For a wear-life article, the installation km is the order's km and
                            ' the installation date is the current time. Other articles get NULL
                            ' for both.
                            cmd.Parameters.AddWithValue("@kmIns", If(esVidaUtil, CType(kilometraje, Object), CType(DBNull.Value, Object)))
                            cmd.Parameters.AddWithValue("@fechaIns", If(esVidaUtil, CType(DateTime.Now, Object), CType(DBNull.Value, Object)))
                            cmd.ExecuteNonQuery()
                        End Using

                        If aplicarInmediato Then
                            ' Each line issues its quantity from the spare-parts warehouse against
                            ' the single outgoing document. The note is "Orden de taller #<id>
                            ' <code>".
                            InventarioPos.RegistrarSalida(conn, trans, linea.ArticuloId, almacenRefaccionesId, linea.Cantidad, "LS0201", documentoSalidaId, Nothing, "Orden de taller #" & CType(ordenId, String) & " " & codigo, usuarioId, Nothing, Nothing, False, Nothing, False)
                        End If
                    Next

                    If documentoSalidaId > 0 Then LigarDocumentoOrden(conn, trans, ordenId, documentoSalidaId, "SALIDA_REFACCIONES", estatus, usuarioId)

                    ' Servicio externo: se genera el cargo al proveedor.
                    If aplicarInmediato AndAlso costoServicioExterno > 0D Then
                        Dim descCxp As String = "Orden de taller #" & CType(ordenId, String) & " - " & If(String.IsNullOrWhiteSpace(descripcionServicio), "servicio externo", descripcionServicio.Trim())
                        ' The charge uses the warehouse's branch. Its description falls back to
                        ' "servicio externo" when no service description was given.
                        Dim cxpId As Long = CxPPos.RegistrarCargoProveedor(conn, trans, proveedorId.Value, sucursalId, usuarioId, costoServicioExterno, descCxp, Nothing, Nothing, Nothing)
                        Using cmd As New NpgsqlCommand("UPDATE log_ordenes_taller SET documento_cxp_id=@doc WHERE id=@id", conn)
                            cmd.Transaction = trans
                            cmd.Parameters.AddWithValue("@doc", cxpId)
                            cmd.Parameters.AddWithValue("@id", ordenId)
                            cmd.ExecuteNonQuery()
                        End Using
                        LigarDocumentoOrden(conn, trans, ordenId, cxpId, "CXP_SERVICIO_EXTERNO", estatus, usuarioId)
                    End If

                    ' Same forward-only odometer rule as at check-in, applied with the order's
                    ' kilometres.
                    Using cmd As New NpgsqlCommand("UPDATE log_vehiculos SET kilometraje_actual=@km WHERE id=@veh AND @km > kilometraje_actual", conn)
                        cmd.Transaction = trans
                        cmd.Parameters.AddWithValue("@km", kilometraje)
                        cmd.Parameters.AddWithValue("@veh", vehiculoId)
                        cmd.ExecuteNonQuery()
                    End Using

                    trans.Commit()
                    ' The audit text has the form "APLICADA: vehiculo 7, 2 refacciones, servicio
                    ' externo 1,500.00". The service part appears only when there is an external
                    ' cost.
                    Bitacora.RegistrarBitacora("ORDEN_TALLER", "ordenes_taller", ordenId, estatus & ": vehiculo " & vehiculoId & ", " & CType(lineas.Count, String) & " refacciones" & If(costoServicioExterno > 0D, ", servicio externo " & costoServicioExterno.ToString("N2"), ""))
                    Return ordenId
                Catch
                    trans.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

End Module
