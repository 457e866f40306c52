' Cash-register operations over PostgreSQL through Npgsql: cancelling a manually entered cash
' movement, reading and rewriting a register's ticket copy legends, and catalog lookups for
' registers, warehouses and open shifts. Every public method opens its own connection from
' ObtenerConexion. The cancellation and the legend save do all their writes in one transaction and
' commit only at the end. The cancellation locks the original movement, checks it against the
' caller's shift, inserts a mirror movement, marks the original cancelled, cascades to loans,
' payroll payments and treasury, and logs to the audit trail only after the commit. The two
' private helpers take an already open connection and start no transaction of their own.
Imports Npgsql

Partial Public Module CajaPos


    ''' <summary>
    ''' Returns the id of the new reversing movement, not of the cancelled one. All checks run
    ''' inside the transaction, so a rejected request leaves nothing written.
    ''' </summary>
    Public Function CancelarMovimientoManual(movimientoId As Long, cajaSesionId As Long, usuarioId As Integer, motivo As String, Optional ficha As String = Nothing) As Long
        Dim motivoTrim = If(motivo, "").Trim()
        ' A null motive counts as empty. For example, " ok " trims to "ok", which has length 2 and
        ' is rejected before any connection is opened.
        If motivoTrim.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo de la cancelacion.")

        Dim nuevoId As Long
        Dim descripcion As String
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Esta funcion solo cancela depositos, retiros y gastos
                    ' capturados a mano: una venta o un cobro se cancelan desde
                    ' su documento.
                    Dim sesId As Long, tipo As String, naturaleza As String, importe As Decimal, conceptoOrigen As String
                    Dim conceptoGastoId As Integer?, estatus As String, tieneDoc As Boolean, turnoAbierto As Boolean
                    Dim orgSesion As Integer, cajaSes As Integer?
                    ' FOR UPDATE OF m locks only the movement row until commit or rollback, so two
                    ' concurrent cancellations of the same movement run one after the other, and
                    ' the second sees CANCELADO. The ninth column is true when the shift has no
                    ' close date or was reopened by this same user. IS NOT DISTINCT FROM makes a
                    ' null reopener count as no match.
                    Using c As New NpgsqlCommand("SELECT m.caja_sesion_id, m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,''), m.concepto_gasto_id, COALESCE(m.estatus,'VIGENTE'), m.documento_id IS NOT NULL, (s.fecha_cierre IS NULL OR s.reabierta_por_usuario_id IS NOT DISTINCT FROM @u), s.sucursal_id, s.caja_id FROM ven_caja_movimientos m JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id WHERE m.id=@id FOR UPDATE OF m", cn, tx)
                        c.Parameters.AddWithValue("@id", movimientoId)
                        c.Parameters.AddWithValue("@u", usuarioId)
                        Using r = c.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("Movimiento de caja no encontrado: " & movimientoId)
                            sesId = r.GetInt64(0) : tipo = r.GetString(1) : naturaleza = r.GetString(2) : importe = r.GetDecimal(3) : conceptoOrigen = r.GetString(4)
                            ' A null subcategory marks a plain deposit or withdrawal; a value
                            ' makes the withdrawal an expense. The later naming and treasury steps
                            ' branch on this.
                            conceptoGastoId = If(r.IsDBNull(5), CType(Nothing, Integer?), CType(r.GetInt32(5), Integer?))
                            estatus = r.GetString(6)
                            tieneDoc = r.GetBoolean(7)
                            turnoAbierto = r.GetBoolean(8)
                            orgSesion = r.GetInt32(9)
                            ' The register id may be null; in that case the per-register
                            ' authorization policy below is never looked up.
                            cajaSes = If(r.IsDBNull(10), CType(Nothing, Integer?), CType(r.GetInt32(10), Integer?))
                        End Using
                    End Using
                    ' The movement must belong to the session passed in. A movement from another
                    ' shift is rejected even when that shift is still open.
                    If sesId <> cajaSesionId Then Throw New InvalidOperationException("Solo se cancelan los movimientos de esta caja y de este turno.")
                    If Not turnoAbierto Then Throw New InvalidOperationException("El turno ya esta cerrado: un turno cerrado ya no mueve dinero.")
                    ExigirEquipoDelTurno(cn, tx, cajaSesionId)
                    ' Reversal rows themselves fail this test, because their type starts with
                    ' CANCELA_ and is neither DEPOSITO nor RETIRO, so a cancellation cannot be
                    ' cancelled.
                    If tieneDoc OrElse (tipo <> "DEPOSITO" AndAlso tipo <> "RETIRO") Then
                        Throw New InvalidOperationException("Aqui solo se cancelan depositos, retiros y gastos capturados a mano. Una venta o un cobro se cancelan desde su documento.")
                    End If
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("Ese movimiento ya esta cancelado.")
                    ' Un retiro sin subcategoria de gasto en una sesion con acreedor
                    ' se cancela primero desde Cuentas por pagar.
                    If Not conceptoGastoId.HasValue AndAlso naturaleza = "EGRESO" Then
                        ' Only an egress without a subcategory is checked. Any creditor found for
                        ' the session blocks the cancellation until the payable side is undone.
                        If AcreedorDeLaSesion(cn, tx, cajaSesionId).HasValue Then
                            Throw New InvalidOperationException("Este retiro ya se entrego al acreedor del escalon de la caja: cancela primero ese pago en Cuentas por pagar.")
                        End If
                    End If

                    ' Politica por caja (exige_autorizacion_cancelar_movimiento): si
                    ' la caja la exige y quien cancela no es administrador ni
                    ' supervisor, se consume una ficha de autorizacion ligada al
                    ' movimiento.
                    Dim exigeCancelar As Boolean = False
                    If cajaSes.HasValue Then
                        Using cAut As New NpgsqlCommand("SELECT COALESCE(exige_autorizacion_cancelar_movimiento,false) FROM cat_cajas WHERE id=@c", cn, tx)
                            cAut.Parameters.AddWithValue("@c", cajaSes.Value)
                            Dim q = cAut.ExecuteScalar()
                            ' A missing register row gives a null scalar, and a null flag is
                            ' coalesced to false; either way no authorization is required.
                            exigeCancelar = q IsNot Nothing AndAlso Not IsDBNull(q) AndAlso Convert.ToBoolean(q)
                        End Using
                    End If
                    ' By default the cancelling user is recorded as authorizer. The token call
                    ' replaces it only when the register demands authorization and the user is
                    ' neither an administrator profile nor a supervisor of the session's branch.
                    ' It receives the movement id as text for the link.
                    Dim autorizo As Integer = usuarioId
                    If exigeCancelar AndAlso Not Sesion.EsAdministradorPerfil AndAlso Not EsSupervisorCaja(usuarioId, orgSesion) Then
                        autorizo = FichasAutorizacionPos.ConsumirOAutoautorizar(cn, tx, ficha, usuarioId, OperacionCancelarMovimientoCaja, cajaSes, "ven_caja_movimientos", movimientoId.ToString())
                    End If

                    ' Un retiro con subcategoria de gasto es un gasto: se cancela y se
                    ' audita como tal.
                    Dim nombreOperacion As String = If(tipo = "RETIRO", If(conceptoGastoId.HasValue, "gasto", "retiro"), "deposito")
                    ' El movimiento que revierte lleva la naturaleza contraria, la
                    ' misma subcategoria que el original y se liga a el con
                    ' movimiento_cancelado_id.
                    Using c As New NpgsqlCommand("INSERT INTO ven_caja_movimientos (" &
                        "caja_sesion_id, tipo_movimiento, naturaleza, importe, concepto, concepto_gasto_id, usuario_id, usuario_autorizo_id, movimiento_cancelado_id" &
                        ") VALUES (@s, @t, @n, @i, @c, @g, @u, @a, @o) RETURNING id", cn, tx)
                        c.Parameters.AddWithValue("@s", cajaSesionId)
                        c.Parameters.AddWithValue("@t", "CANCELA_" & tipo)
                        ' Flips the direction: INGRESO becomes EGRESO, and any other value becomes
                        ' INGRESO. The amount stays positive, so the two rows offset each other.
                        c.Parameters.AddWithValue("@n", If(naturaleza = "INGRESO", "EGRESO", "INGRESO"))
                        c.Parameters.AddWithValue("@i", importe)
                        ' The prefix uses part of the 200 characters. "Cancela retiro #57: " is 20
                        ' characters, which leaves 180 for the motive before Left cuts it.
                        c.Parameters.AddWithValue("@c", Left("Cancela " & nombreOperacion & " #" & movimientoId & ": " & motivoTrim, 200))
                        ' DBNull.Value stores SQL NULL when the original had no subcategory,
                        ' keeping the reversal in the same expense class as the original.
                        c.Parameters.AddWithValue("@g", If(conceptoGastoId.HasValue, CObj(conceptoGastoId.Value), DBNull.Value))
                        c.Parameters.AddWithValue("@u", usuarioId)
                        c.Parameters.AddWithValue("@a", autorizo)
                        c.Parameters.AddWithValue("@o", movimientoId)
                        ' RETURNING id comes back as the single scalar, and this is the method's
                        ' result.
                        nuevoId = Convert.ToInt64(c.ExecuteScalar())
                    End Using
                    ' The original row stays locked from the initial SELECT. The stored motive is
                    ' truncated to 200 characters, independent of the concept text above.
                    Using c As New NpgsqlCommand("UPDATE ven_caja_movimientos SET estatus='CANCELADO', cancelado_por_usuario_id=@u, cancelado_en=CURRENT_TIMESTAMP, motivo_cancelacion=@m WHERE id=@id", cn, tx)
                        c.Parameters.AddWithValue("@u", usuarioId)
                        c.Parameters.AddWithValue("@m", Left(motivoTrim, 200))
                        c.Parameters.AddWithValue("@id", movimientoId)
                        c.ExecuteNonQuery()
                    End Using
                    ' El prestamo ligado al movimiento tambien se cancela.
                    PuenteOperativoPos.CancelarPrestamoDeMovimiento(cn, tx, movimientoId, motivoTrim)
                    ' Los pagos de prenomina ligados al movimiento se cancelan en
                    ' cascada.
                    Using cCasc As New NpgsqlCommand("UPDATE nom_prenomina_pagos SET cancelado=TRUE, cancelado_at=now() WHERE caja_movimiento_id=@m AND NOT cancelado", cn, tx)
                        cCasc.Parameters.AddWithValue("@m", movimientoId)
                        cCasc.ExecuteNonQuery()
                    End Using
                    ' Un movimiento sin subcategoria de gasto se revierte tambien en
                    ' tesoreria, en la misma transaccion.
                    If Not conceptoGastoId.HasValue Then
                        ' Only movements without a subcategory reach treasury. Expenses are
                        ' reverted in the register alone.
                        TesoreriaPos.RevertirRetiroDeCaja(cn, tx, cajaSesionId, movimientoId, usuarioId, motivoTrim)
                    End If

                    tx.Commit()
                    ' Built after the commit from values read under the lock, so the log text
                    ' shows the original amount with two decimals and its original concept.
                    descripcion = "Cancelo " & nombreOperacion & " #" & movimientoId & " de " & importe.ToString("N2") & " (" & conceptoOrigen & "). Motivo: " & motivoTrim
                Catch
                    ' Any exception, including the validation throws above, rolls back every write
                    ' and rethrows the original exception unchanged.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' Written after the connection is closed and only on a successful commit. An error while
        ' logging does not undo the committed cancellation.
        Bitacora.RegistrarBitacora(OperacionCancelarMovimientoCaja, "caja_movimientos", cajaSesionId, descripcion)
        Return nuevoId
    End Function

    ' =========================================================
    '           Tickets copia (leyenda del pie del ticket)
    ' =========================================================
    Public Function ObtenerCopiasTicket(cajaId As Integer) As List(Of CopiaTicketDTO)
        ' Returns an empty list when the register has no legends. Rows come back in their stored
        ' order.
        Dim res As New List(Of CopiaTicketDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT orden, leyenda FROM cat_cajas_copias_ticket WHERE caja_id=@c ORDER BY orden", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        res.Add(New CopiaTicketDTO With {.Orden = rd.GetInt32(0), .Leyenda = rd.GetString(1)})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Replaces a register's legends as a whole: deletes them all, then reinserts the non-blank
    ''' ones numbered from 1. For example, ["A", "  ", "B"] is stored as 1 "A" and 2 "B".
    ''' </summary>
    Public Sub GuardarCopiasTicket(cajaId As Integer, copias As List(Of CopiaTicketDTO))
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Using cmd As New NpgsqlCommand("DELETE FROM cat_cajas_copias_ticket WHERE caja_id=@c", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    cmd.ExecuteNonQuery()
                End Using
                ' The order counter moves only when a row is inserted, so gaps left by blank
                ' entries close up.
                Dim orden As Integer = 1
                For Each cp In copias
                    ' Blank entries are skipped before the limit check, so they never use up one
                    ' of the five slots.
                    If String.IsNullOrWhiteSpace(cp.Leyenda) Then Continue For
                    ' After five inserts the counter is 6, and the next non-blank legend ends the
                    ' loop. Anything after it is discarded.
                    If orden > 5 Then Exit For
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO cat_cajas_copias_ticket(caja_id, orden, leyenda) VALUES (@c,@o,@l)", cn, tx)
                        cmd.Parameters.AddWithValue("@c", cajaId)
                        cmd.Parameters.AddWithValue("@o", orden)
                        cmd.Parameters.AddWithValue("@l", cp.Leyenda.Trim())
                        cmd.ExecuteNonQuery()
                    End Using
                    orden += 1
                Next
                ' Until this commit, readers outside the transaction still see the previous
                ' legends, never a half-deleted list.
                tx.Commit()
            End Using
        End Using
    End Sub

    ' =========================================================
    '        Cajas por sucursal (componente reutilizable)
    ' =========================================================
    Public Function ObtenerCajasCatalogo() As DataTable
        ' Catalogo de cajas con su sucursal, moneda y almacen default, y sus
        ' banderas de configuracion. Las columnas que pueden venir nulas usan
        ' COALESCE con su valor default.
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            ' Flags compared with =true show "No" when the column is null. Flags wrapped in
            ' COALESCE take their stated default, so a null ve_clientes_otras_sucursales shows
            ' "Si". The inner join leaves out registers without a matching branch, while the left
            ' joins keep those without a currency or warehouse and show 0 or an empty name.
            Using da As New NpgsqlDataAdapter(
                "SELECT c.id, s.nombre sucursal, c.codigo, c.descripcion, " &
                "COALESCE(m.codigo,'') moneda, c.efectivo_permitido, " &
                "c.efectivo_minimo, CASE WHEN c.activo=true THEN 'Si' ELSE 'No' END activo, " &
                "CASE WHEN c.acepta_cobranza_cxc=true THEN 'Si' ELSE 'No' END cobranza_cxc, " &
                "CASE WHEN c.acepta_devoluciones=true THEN 'Si' ELSE 'No' END devoluciones, " &
                "CASE WHEN c.acepta_gastos=true THEN 'Si' ELSE 'No' END gastos, " &
                "CASE WHEN c.acepta_pago_proveedores=true THEN 'Si' ELSE 'No' END pago_proveedores, " &
                "CASE WHEN c.acepta_mermas=true THEN 'Si' ELSE 'No' END mermas, " &
                "CASE WHEN c.pide_surtidor=true THEN 'Si' ELSE 'No' END pide_surtidor, " &
                "CASE WHEN c.acepta_precio_margen=true THEN 'Si' ELSE 'No' END precio_margen, " &
                "CASE WHEN c.acepta_precios=true THEN 'Si' ELSE 'No' END precios, " &
                "CASE WHEN c.acepta_compras=true THEN 'Si' ELSE 'No' END compras, " &
                "c.compra_tipo, " &
                "CASE WHEN c.muestra_existencia=true THEN 'Si' ELSE 'No' END muestra_existencia, " &
                "CASE WHEN c.muestra_esperado_cierre=true THEN 'Si' ELSE 'No' END muestra_esperado, " &
                "CASE WHEN c.usa_bascula=true THEN 'Si' ELSE 'No' END bascula, " &
                "CASE WHEN c.cobra=true THEN 'Si' ELSE 'No' END cobra, " &
                "CASE WHEN c.vende_a_credito=true THEN 'Si' ELSE 'No' END credito, " &
                "CASE WHEN c.exige_autorizacion_cambio_precio=true THEN 'Si' ELSE 'No' END exige_autorizacion, " &
                "CASE WHEN c.pos_mostrar_reorden=true THEN 'Si' ELSE 'No' END muestra_reorden, " &
                "CASE WHEN c.exige_autorizacion_cancelar_movimiento=true THEN 'Si' ELSE 'No' END exige_cancelar_movimiento, " &
                "c.grupo, COALESCE(c.impresora_tickets,'') impresora_tickets, " &
                "CASE WHEN c.modo_rapido=true THEN 'Si' ELSE 'No' END modo_rapido, " &
                "CASE WHEN c.solo_efectivo=true THEN 'Si' ELSE 'No' END solo_efectivo, " &
                "CASE WHEN c.auto_apertura=true THEN 'Si' ELSE 'No' END auto_apertura, " &
                "CASE WHEN c.auto_cierre=true THEN 'Si' ELSE 'No' END auto_cierre, " &
                "COALESCE(TO_CHAR(c.hora_auto_cierre,'HH24:MI'),'') hora_auto_cierre, " &
                "COALESCE(c.fondo_fijo,0) fondo_fijo, " &
                "COALESCE(c.ancho_ticket,40) ancho_ticket, " &
                "CASE WHEN c.modo_kiosco=true THEN 'Si' ELSE 'No' END modo_kiosco, " &
                "CASE WHEN c.recordatorio_retiro_activo=true THEN 'Si' ELSE 'No' END recordatorio_activo, " &
                "c.recordatorio_retiro_monto, " &
                "CASE WHEN c.recordatorio_retiro_restrictivo=true THEN 'Si' ELSE 'No' END recordatorio_restrictivo, " &
                "c.sucursal_id, COALESCE(c.moneda_id,0) moneda_id, " &
                "COALESCE(c.almacen_id,0) almacen_id, COALESCE(a.nombre,'') almacen, " &
                "COALESCE(c.pagare_beneficiario,'') pagare_beneficiario, " &
                "COALESCE(c.modulo,'') modulo, COALESCE(c.modo_tickets,'SERVIDOR') modo_tickets, " &
                "COALESCE(c.equipo_turno,'LIBRE') equipo_turno, " &
                "CASE WHEN c.turno_cruza_dia=true THEN 'Si' ELSE 'No' END turno_cruza_dia, " &
                "COALESCE(c.turno_horas_maximas,14) turno_horas_maximas, " &
                "COALESCE(TO_CHAR(c.horario_apertura,'HH24:MI'),'') horario_apertura, " &
                "COALESCE(TO_CHAR(c.horario_cierre,'HH24:MI'),'') horario_cierre, " &
                "COALESCE(c.aviso_fondo_minutos,60) aviso_fondo_minutos, " &
                "COALESCE(c.formato_factura,'CARTA') formato_factura, " &
                "CASE WHEN COALESCE(c.ve_clientes_otras_sucursales,true) THEN 'Si' ELSE 'No' END clientes_otras_sucursales, " &
                "CASE WHEN COALESCE(c.acepta_movimientos,true) THEN 'Si' ELSE 'No' END movimientos, " &
                "CASE WHEN COALESCE(c.acepta_facturar,false) THEN 'Si' ELSE 'No' END facturar, " &
                "CASE WHEN COALESCE(c.acepta_merma_inversa,false) THEN 'Si' ELSE 'No' END merma_inversa, " &
                "CASE WHEN COALESCE(c.acepta_existencias_grupo,false) THEN 'Si' ELSE 'No' END existencias_grupo, " &
                "CASE WHEN COALESCE(c.acepta_pedido_hermana,false) THEN 'Si' ELSE 'No' END pedido_hermana, " &
                "CASE WHEN COALESCE(c.acepta_traspasos,false) THEN 'Si' ELSE 'No' END traspasos, " &
                "CASE WHEN COALESCE(c.solicitudes_al_central,false) THEN 'Si' ELSE 'No' END solicitudes_al_central, " &
                "CASE WHEN COALESCE(c.corte_automatico,false) THEN 'Si' ELSE 'No' END corte_automatico," &
                "CASE WHEN COALESCE(c.acepta_credito_clientes,false) THEN 'Si' ELSE 'No' END credito_clientes, " &
                "CASE WHEN COALESCE(c.acepta_devoluciones_otro_dia,false) THEN 'Si' ELSE 'No' END devoluciones_otro_dia, " &
                "CASE WHEN COALESCE(c.vende_sin_servidor,false) THEN 'Si' ELSE 'No' END vende_sin_servidor, " &
                "COALESCE(c.protocolo_impresora,'servidor') protocolo_impresora, " &
                "CASE WHEN COALESCE(c.modo_compacto,false) THEN 'Si' ELSE 'No' END modo_compacto, " &
                "CASE WHEN COALESCE(c.modo_detalle,false) THEN 'Si' ELSE 'No' END modo_detalle, " &
                "COALESCE(c.modo_captura,'AMBOS') modo_captura, " &
                "COALESCE(c.modo_renglones,'AGRUPADO') modo_renglones " &
                "FROM cat_cajas c INNER JOIN sis_sucursales s ON s.id=c.sucursal_id " &
                "LEFT JOIN sis_monedas m ON m.id=c.moneda_id " &
                "LEFT JOIN cat_almacenes a ON a.id=c.almacen_id " &
                "ORDER BY s.nombre, c.codigo", cn)
                ' The adapter opens nothing itself here, because the connection is already open.
                ' The column names in the table are the SQL aliases, not the source column names.
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerAlmacenesPorSucursal(sucursalId As Integer) As DataTable
        ' Almacenes activos de una sucursal
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT id, nombre FROM cat_almacenes WHERE sucursal_id=@s AND activo=true ORDER BY orden, nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns Nothing when the branch has no active warehouse. The lowest id is taken as the
    ''' oldest.
    ''' </summary>
    Private Function ResolverAlmacenPrincipal(cn As NpgsqlConnection, sucursalId As Integer) As Integer?
        ' El almacen activo mas antiguo de la sucursal cuenta como principal.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM cat_almacenes WHERE sucursal_id=@s AND activo=true ORDER BY id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
            Return Convert.ToInt32(r)
        End Using
    End Function

    ''' <summary>
    ''' If several sessions of the register are open, ORDER BY s.id DESC describes the newest one.
    ''' </summary>
    Private Function DescribirTurnoAbierto(cn As NpgsqlConnection, cajaId As Integer) As String
        ' Mensaje para cuando se quiere desactivar una caja con turno abierto:
        ' da el codigo de la caja, el numero de turno y quien lo abrio. Sin
        ' fila, cae al mensaje generico.
        Using c As New NpgsqlCommand("SELECT c.codigo, s.id, s.fecha_apertura, COALESCE(u.nombre,'') FROM ven_caja_sesiones s JOIN cat_cajas c ON c.id=s.caja_id LEFT JOIN sis_usuarios u ON u.id=s.usuario_apertura_id WHERE s.caja_id=@c AND s.estatus='ABIERTA' ORDER BY s.id DESC LIMIT 1", cn)
            c.Parameters.AddWithValue("@c", cajaId)
            Using r = c.ExecuteReader()
                If r.Read() Then
                    ' The opener's name is left out when the coalesced value is empty. The open
                    ' date uses the shared FormatoFechaHora pattern.
                    Return "La caja " & r.GetString(0) & " tiene abierto el turno #" & r.GetInt64(1) &
                        " (desde " & r.GetDateTime(2).ToString(FormatoFechaHora) &
                        If(r.GetString(3) <> "", ", de " & r.GetString(3), "") & ")." & Environment.NewLine &
                        "No se puede desactivar mientras se trabaja en ella: desactivarla no cierra el turno, solo deja a su cajero sin poder volver a entrar. Haz el corte y despues desactivala."
                End If
            End Using
        End Using
        Return "La caja tiene un turno abierto: haz el corte antes de desactivarla."
    End Function

    ''' <summary>
    ''' Also returns Nothing when the session does not exist, is not ABIERTA, or the register's
    ''' compra_tipo is null, because each of these gives no row or a null scalar.
    ''' </summary>
    Public Function CompraTipoDelTurno(cajaSesionId As Long) As String
        ' El tipo de compra de un turno abierto vive en su caja; Nothing si la
        ' caja no acepta compras.
        Using cn = ObtenerConexion()
            cn.Open()
            Using c As New NpgsqlCommand("SELECT c.compra_tipo FROM ven_caja_sesiones s JOIN cat_cajas c ON c.id=s.caja_id WHERE s.id=@s AND s.estatus='ABIERTA' AND c.acepta_compras", cn)
                c.Parameters.AddWithValue("@s", cajaSesionId)
                Dim r = c.ExecuteScalar()
                Return If(r Is Nothing OrElse IsDBNull(r), Nothing, CStr(r))
            End Using
        End Using
    End Function

End Module
