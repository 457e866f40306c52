' Manages employee loans, advances, vacations and leave/absence records in PostgreSQL through
' Npgsql, and writes audit entries with Bitacora.RegistrarBitacora. Loans and advances each keep a
' header row plus a history row in their *_movimientos table for every change. The loan operations
' that change money lock the header with FOR UPDATE inside a transaction, update it, append the
' movement, commit, and only then write the audit entry. Advances are tied to a payroll window:
' the period helpers in NominaPrenominaPos pick the period containing a date, and PeriodoCerrado
' moves the window forward while the matching prenomina is already closed. The listing functions
' share one pattern: optional filters, the session's branch fragment, and NominaPos.Llenar to fill
' a DataTable.
Imports Npgsql

Module NominaMovimientosPos

    ' ============================================================
    '  Prestamos a empleado (nom_prestamos / nom_prestamos_movimientos)
    ' ============================================================
    Public Function ObtenerPrestamos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Dim sql As String =
            "SELECT p.id, p.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "e.numero_empleado, COALESCE(s.nombre,'') AS sucursal, " &
            "p.periodo_id, COALESCE(per.descripcion,'') AS periodo, " &
            "p.fecha_prestamo, p.monto_total, p.monto_descuento, p.saldo_pendiente, p.periodicidad, p.estado, " &
            "CASE WHEN p.origen='CAJA' THEN 'Caja (directo)' WHEN p.origen='FALTANTE' THEN 'Faltante de caja' " &
            "     WHEN p.entrega='ANTERIOR' THEN 'Anterior al sistema' WHEN p.entrega='CAJA' THEN 'Vale en caja' || COALESCE(' - ' || se.nombre,'') " &
            "ELSE 'Tesoreria' END AS entrega, " &
            "COALESCE(p.observaciones,'') AS observaciones, p.ajuste_pendiente " &
            "FROM nom_prestamos p " &
            "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
            "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
            "LEFT JOIN nom_periodos per ON per.id = p.periodo_id " &
            "LEFT JOIN sis_sucursales se ON se.id = p.sucursal_entrega_id " &
            "WHERE 1=1 " &
            If(empleadoId > 0, "AND p.empleado_id=@e ", "") &
            If(sucursalId > 0, "AND e.sucursal_id=@s ", "") &
            If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", "AND p.estado=@estado ") &
            Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
            " ORDER BY p.fecha_prestamo DESC, p.id DESC"
        ' Each call opens and disposes its own connection, so nothing here holds state between
        ' calls.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the loan's history in chronological order. id breaks ties between movements dated
    ''' the same day, so saldo_despues reads as a running balance from top to bottom.
    ''' </summary>
    Public Function ObtenerMovimientosPrestamo(prestamoId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, fecha_movimiento, tipo, importe, saldo_despues, " &
                    "COALESCE(referencia,'') AS referencia, COALESCE(observaciones,'') AS observaciones, created_at " &
                    "FROM nom_prestamos_movimientos WHERE prestamo_id=@p ORDER BY fecha_movimiento, id", cn)
                cmd.Parameters.AddWithValue("@p", prestamoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Da de alta un prestamo. Si se paga en caja, nace POR_ENTREGAR y no se mueve dinero hasta que el
    ''' cajero lo entregue; si es anterior al sistema tampoco se mueve dinero; si no, se registra la salida
    ''' en tesoreria.
    ''' </summary>
    Public Function CrearPrestamo(dto As PrestamoEmpleadoDTO) As Integer
        ' Example: a total of 1000 with a discount of 1200 fails the third check, while 1000 and
        ' 1000 pass, giving a loan settled in one period.
        If dto.MontoTotal <= 0 Then Throw New ArgumentException("El monto del prestamo tiene que ser mayor a cero.")
        If dto.MontoDescuento <= 0 Then Throw New ArgumentException("El descuento por periodo tiene que ser mayor a cero.")
        If dto.MontoDescuento > dto.MontoTotal Then Throw New ArgumentException("El descuento por periodo no puede ser mayor al prestamo completo.")

        ' The comparison ignores case. Any entrega other than CAJA or ANTERIOR, including Nothing,
        ' is stored as TESORERIA and takes the treasury branch at the end.
        Dim quedaPorEntregar = String.Equals(dto.Entrega, "CAJA", StringComparison.OrdinalIgnoreCase)
        Dim esAnterior = String.Equals(dto.Entrega, "ANTERIOR", StringComparison.OrdinalIgnoreCase)
        ' GetValueOrDefault turns a missing SucursalEntregaId into 0, so both Nothing and
        ' non-positive ids are rejected for cash-desk loans.
        If quedaPorEntregar AndAlso Not dto.SucursalEntregaId.GetValueOrDefault() > 0 Then
            Throw New ArgumentException("Di en que sucursal lo paga la caja.")
        End If
        ' This precondition is checked before any connection is opened, so a missing link fails
        ' without touching the database; the message adds what FaltaParaEnlazar reports.
        If quedaPorEntregar AndAlso Not PuenteOperativoPos.EnlaceCompleto() Then
            Throw New InvalidOperationException("Para pagarlo en caja hace falta " & PuenteOperativoPos.FaltaParaEnlazar() & ".")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The header insert, the ALTA movement and, on the treasury branch, the treasury
            ' outflow all share this transaction. If any step throws, disposal without Commit
            ' rolls back all of them.
            Using tx = cn.BeginTransaction()
                ' A positive ConceptoId from the DTO wins. Otherwise the default loan concept is
                ' looked up inside the same transaction, and a non-positive result is later stored
                ' as NULL.
                Dim conceptoPrestamo As Integer? = If(dto.ConceptoId.GetValueOrDefault() > 0, dto.ConceptoId, PuenteOperativoPos.ConceptoPrestamoDeFabrica(cn, tx))

                Dim newId As Integer
                ' @mt appears twice in VALUES, so saldo_pendiente starts equal to monto_total.
                ' Example: a 3000 loan starts with 3000 pending. RETURNING id hands the new key to
                ' ExecuteScalar.
                Using cmd As New NpgsqlCommand("INSERT INTO nom_prestamos (empleado_id, periodo_id, fecha_prestamo, " &
                        "monto_total, monto_descuento, saldo_pendiente, periodicidad, estado, observaciones, " &
                        "entrega, sucursal_entrega_id, capturado_por, concepto_id) " &
                        "VALUES (@e,@p,@f,@mt,@md,@mt,@per,@est,@obs,@ent,@suc,@cap,@con) RETURNING id", cn, tx)
                    ' Cash-desk loans start as POR_ENTREGAR, which the ACTIVO-only operations such
                    ' as AbonarPrestamo and ReestructurarPrestamo do not find; CancelarPrestamo
                    ' still accepts them.
                    cmd.Parameters.AddWithValue("@est", If(quedaPorEntregar, "POR_ENTREGAR", "ACTIVO"))
                    cmd.Parameters.AddWithValue("@ent", If(quedaPorEntregar, "CAJA", If(esAnterior, "ANTERIOR", "TESORERIA")))
                    ' These three parameters are typed explicitly as Integer so Npgsql can send
                    ' DBNull.Value with a known type. The delivery branch is stored only for
                    ' cash-desk loans.
                    cmd.Parameters.Add(New NpgsqlParameter("@suc", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(quedaPorEntregar, CObj(dto.SucursalEntregaId.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@cap", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(Sesion.UsuarioActualID > 0, CObj(Sesion.UsuarioActualID), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@con", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(conceptoPrestamo.GetValueOrDefault() > 0, CObj(conceptoPrestamo.Value), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                    cmd.Parameters.AddWithValue("@p", NominaPos.Opcional(dto.PeriodoId))
                    cmd.Parameters.AddWithValue("@f", dto.FechaPrestamo)
                    cmd.Parameters.AddWithValue("@mt", dto.MontoTotal)
                    cmd.Parameters.AddWithValue("@md", dto.MontoDescuento)
                    ' The periodicity is first stripped of placeholder text by PeriodicidadLimpia,
                    ' then resolved for the employee inside the same transaction before being
                    ' stored.
                    cmd.Parameters.AddWithValue("@per", PuenteOperativoPos.PeriodicidadDelEmpleado(cn, tx, dto.EmpleadoId, PeriodicidadLimpia(dto.Periodicidad)))
                    cmd.Parameters.AddWithValue("@obs", NominaPos.TextoOpcional(dto.Observaciones))
                    newId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using

                ' The ALTA movement records the full amount as both importe and saldo_despues. Its
                ' reference is built in SQL, so a loan with id 42 gets 'ALTA-42'.
                Using cmd As New NpgsqlCommand("INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
                        "saldo_despues, referencia, observaciones) VALUES (@id,@f,'ALTA',@m,@m,'ALTA-' || @id, @obs)", cn, tx)
                    cmd.Parameters.AddWithValue("@id", newId)
                    cmd.Parameters.AddWithValue("@f", dto.FechaPrestamo)
                    cmd.Parameters.AddWithValue("@m", dto.MontoTotal)
                    ' The observation text depends on the same three-way choice made for entrega:
                    ' cash desk, earlier than the system, or treasury.
                    cmd.Parameters.AddWithValue("@obs", If(quedaPorEntregar, "Alta del prestamo: vale por entregar en caja",
                                                            If(esAnterior, "Alta de prestamo anterior al sistema (ya entregado)", "Alta del prestamo")))
                    cmd.ExecuteNonQuery()
                End Using

                ' A cash-desk loan is committed without any treasury movement; money is expected
                ' to leave the cash desk later, when it is delivered.
                If quedaPorEntregar Then
                    ' Hay que entregarle el dinero: nace por entregar y no se mueve caja aun.
                    tx.Commit()
                    ' The audit entry is written only after Commit succeeds, so a rolled-back loan
                    ' leaves no log line. SucursalEntregaId.Value is safe here because the earlier
                    ' check required it for cash-desk loans.
                    Bitacora.RegistrarBitacora("ALTA_PRESTAMO", "nom_prestamos", newId,
                        "Vale de prestamo de " & dto.MontoTotal.ToString("N2") & " por entregar en la caja de la sucursal " &
                        dto.SucursalEntregaId.Value & ", a descontar " & dto.MontoDescuento.ToString("N2") & " por periodo.")
                    Return newId
                End If

                ' A loan from before the system keeps its full balance to be discounted but moves
                ' no money today, so it commits with only the header and ALTA rows.
                If esAnterior Then
                    ' Prestamo vigente de antes del sistema: ya esta pagado y no se mueve caja hoy.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("ALTA_PRESTAMO", "nom_prestamos", newId,
                        "Prestamo anterior al sistema de " & dto.MontoTotal.ToString("N2") & ", a descontar " & dto.MontoDescuento.ToString("N2") & " por periodo. No mueve dinero.")
                    Return newId
                End If

                ' Prestamo nuevo: se le da el dinero y eso es una salida de tesoreria.
                Dim movimientoCaja = PuenteOperativoPos.RegistrarSalidaTesoreria(cn, tx, dto.MontoTotal,
                    "Prestamo a empleado #" & dto.EmpleadoId, Sesion.UsuarioActualID, Nothing)
                ' Commit comes after RegistrarSalidaTesoreria, so the loan and its treasury
                ' outflow either both persist or, if the outflow throws, both roll back.
                tx.Commit()
                ' movimientoCaja is used as a Boolean: the audit text mentions the treasury
                ' outflow only when that call returned True.
                Bitacora.RegistrarBitacora("ALTA_PRESTAMO", "nom_prestamos", newId,
                    "Prestamo de " & dto.MontoTotal.ToString("N2") & " a descontar " & dto.MontoDescuento.ToString("N2") & " por periodo." &
                    If(movimientoCaja, " Salida registrada en tesoreria.", ""))
                Return newId
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Registra un abono manual a un prestamo activo; si el saldo llega a cero queda liquidado.
    ''' </summary>
    Public Sub AbonarPrestamo(prestamoId As Integer, fecha As Date, importe As Decimal, referencia As String, observaciones As String)
        ' A zero or negative payment is rejected before any connection is opened.
        If importe <= 0 Then Throw New ArgumentException("El abono tiene que ser mayor a cero.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim saldo As Decimal, nuevoSaldo As Decimal
                ' Only ACTIVO loans match, and FOR UPDATE locks the row until commit. Two
                ' concurrent payments therefore run one after the other, and the second reads the
                ' balance the first left.
                Using cmd As New NpgsqlCommand("SELECT saldo_pendiente FROM nom_prestamos WHERE id=@id AND estado='ACTIVO' FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    Dim v = cmd.ExecuteScalar()
                    ' ExecuteScalar gives Nothing when no row matches, which covers a missing id
                    ' as well as a loan in any other state.
                    If v Is Nothing OrElse Convert.IsDBNull(v) Then Throw New InvalidOperationException("El prestamo no existe o ya no esta activo.")
                    saldo = Convert.ToDecimal(v)
                End Using
                ' Overpayment is refused outright rather than capped. Example: with 500 pending, a
                ' payment of 600 throws.
                If importe > saldo Then Throw New InvalidOperationException("El abono (" & importe.ToString("N2") & ") es mayor al saldo pendiente (" & saldo.ToString("N2") & ").")
                nuevoSaldo = saldo - importe
                Using cmd As New NpgsqlCommand("UPDATE nom_prestamos SET saldo_pendiente=@s, estado=@e WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                    ' A balance that reaches zero settles the loan. Example: 500 pending minus a
                    ' 500 payment leaves 0, so the loan becomes LIQUIDADO and AbonarPrestamo no
                    ' longer finds it.
                    cmd.Parameters.AddWithValue("@e", If(nuevoSaldo <= 0, "LIQUIDADO", "ACTIVO"))
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    cmd.ExecuteNonQuery()
                End Using
                ' The ABONO movement stores the balance after the payment, which keeps
                ' saldo_despues consistent with the header updated just above.
                Using cmd As New NpgsqlCommand("INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
                        "saldo_despues, referencia, observaciones) VALUES (@id,@f,'ABONO',@i,@s,@ref,@obs)", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    cmd.Parameters.AddWithValue("@f", fecha)
                    cmd.Parameters.AddWithValue("@i", importe)
                    cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                    cmd.Parameters.AddWithValue("@ref", NominaPos.TextoOpcional(referencia))
                    cmd.Parameters.AddWithValue("@obs", NominaPos.TextoOpcional(observaciones))
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' Logging runs after the connection is disposed, so it happens only when the whole
        ' transaction committed.
        Bitacora.RegistrarBitacora("ABONO_PRESTAMO", "nom_prestamos", prestamoId, "Abono manual de " & importe.ToString("N2") & ".")
    End Sub

    ''' <summary>Limpia la periodicidad: a veces traemos "(sin periodicidad)" y no es un dato real.</summary>
    Private Function PeriodicidadLimpia(periodicidad As String) As String
        ' Nothing becomes an empty string, and any value starting with "(" also becomes empty.
        ' Example: "(sin periodicidad)" gives "" and " QUINCENAL " gives "QUINCENAL". Callers
        ' treat "" as "keep the current periodicity".
        Dim p As String = If(periodicidad, "").Trim()
        Return If(p.StartsWith("("), "", p)
    End Function

    ''' <summary>
    ''' Cambia cuanto del prestamo se descuenta por periodo y con que periodo. Si no trae periodicidad,
    ''' se conserva la que ya tenia.
    ''' </summary>
    Public Sub CambiarDescuentoPrestamo(prestamoId As Integer, montoDescuento As Decimal, periodoId As Integer?, periodicidad As String)
        ' Only a positive discount is accepted; periodoId may be Nothing, which NominaPos.Opcional
        ' passes along for periodo_id.
        If montoDescuento <= 0 Then Throw New ArgumentException("El descuento por periodo tiene que ser mayor a cero.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An empty @per leaves periodicidad unchanged. When ajuste_pendiente is set, the CASE
            ' expressions record who adjusted and when, then clear the flag; when it is not set,
            ' the previous ajustado_* values are kept. Only ACTIVO loans are updated.
            Using cmd As New NpgsqlCommand("UPDATE nom_prestamos SET monto_descuento=@m, periodo_id=@p, " &
                    "periodicidad=CASE WHEN @per = '' THEN periodicidad ELSE @per END, " &
                    "ajustado_por=CASE WHEN ajuste_pendiente THEN @u ELSE ajustado_por END, " &
                    "ajustado_en=CASE WHEN ajuste_pendiente THEN CURRENT_TIMESTAMP ELSE ajustado_en END, " &
                    "ajuste_pendiente=FALSE WHERE id=@id AND estado='ACTIVO'", cn)
                ' The user id is typed explicitly so DBNull.Value can be sent when there is no
                ' logged-in user id.
                cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(Sesion.UsuarioActualID > 0, CObj(Sesion.UsuarioActualID), DBNull.Value)})
                cmd.Parameters.AddWithValue("@m", montoDescuento)
                cmd.Parameters.AddWithValue("@p", NominaPos.Opcional(periodoId))
                cmd.Parameters.AddWithValue("@per", PeriodicidadLimpia(periodicidad))
                cmd.Parameters.AddWithValue("@id", prestamoId)
                ' Zero affected rows means the id is missing or the loan is not ACTIVO, and the
                ' audit entry below is skipped because of the throw.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("El prestamo no existe o ya no esta activo.")
            End Using
        End Using
        Bitacora.RegistrarBitacora("CAMBIO_DESCUENTO_PRESTAMO", "nom_prestamos", prestamoId, "Nuevo descuento por periodo: " & montoDescuento.ToString("N2") & ".")
    End Sub

    ''' <summary>
    ''' Cancela un prestamo sin abonarle nada (hay que decir por que). Es un error de captura o un prestamo
    ''' que no se materializo, y no se borra para que siga su alta, su cancelacion y el motivo en la bitacora.
    ''' Si aun estaba por entregar, como ese vale nunca salio de la caja, no hay nada que devolver.
    ''' </summary>
    Public Sub CancelarPrestamo(prestamoId As Integer, motivo As String)
        ' A blank or whitespace reason is rejected; the trimmed reason goes to both the header and
        ' the movement.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Cancelar un prestamo exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim saldo As Decimal
                ' Cancellation also accepts POR_ENTREGAR loans. The row is locked so the balance
                ' read here is the one written into the CANCELACION movement.
                Using cmd As New NpgsqlCommand("SELECT saldo_pendiente FROM nom_prestamos WHERE id=@id AND estado IN ('ACTIVO','POR_ENTREGAR') FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    Dim v = cmd.ExecuteScalar()
                    If v Is Nothing OrElse Convert.IsDBNull(v) Then Throw New InvalidOperationException("El prestamo no existe o ya no esta activo.")
                    saldo = Convert.ToDecimal(v)
                End Using
                ' The reason is appended, not replaced. Example: with NULL observations and reason
                ' "duplicado", the field becomes ' | Cancelado: duplicado'. The balance is forced
                ' to 0 whatever was pending.
                Using cmd As New NpgsqlCommand("UPDATE nom_prestamos SET estado='CANCELADO', saldo_pendiente=0, " &
                        "observaciones=COALESCE(observaciones,'') || ' | Cancelado: ' || @m WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@m", motivo.Trim())
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    cmd.ExecuteNonQuery()
                End Using
                ' The movement records the balance that was written off as importe, with
                ' saldo_despues 0 and today's server date. Loan 42 gets the reference
                ' 'CANCELA-42'.
                Using cmd As New NpgsqlCommand("INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
                        "saldo_despues, referencia, observaciones) VALUES (@id, CURRENT_DATE, 'CANCELACION', @i, 0, 'CANCELA-' || @id, @obs)", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    cmd.Parameters.AddWithValue("@i", saldo)
                    cmd.Parameters.AddWithValue("@obs", motivo.Trim())
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_PRESTAMO", "nom_prestamos", prestamoId, "Cancelacion. Motivo: " & motivo.Trim())
    End Sub

    ''' <summary>
    ''' Only active deferrals whose whole range falls inside the requested window are returned.
    ''' Example: a window of the 1st to the 15th includes a deferral from the 1st to the 15th but
    ''' not one from the 10th to the 20th.
    ''' </summary>
    Public Function ObtenerPrestamosDiferidos(desde As Date, hasta As Date) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT d.id, d.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                    "d.periodo_id, d.fecha_inicio, d.fecha_fin, d.motivo, d.usuario, d.created_at " &
                    "FROM nom_prenomina_prestamos_diferidos d INNER JOIN nom_empleados e ON e.id = d.empleado_id " &
                    "WHERE d.activo AND d.fecha_inicio >= @desde AND d.fecha_fin <= @hasta ORDER BY d.fecha_inicio DESC", cn)
                cmd.Parameters.AddWithValue("@desde", desde)
                cmd.Parameters.AddWithValue("@hasta", hasta)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Quita un prestamo diferido (soft delete).</summary>
    Public Sub QuitarPrestamoDiferido(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A deferral counts as locked when a CERRADA prenomina has the same period id and
            ' exact dates, and either covers all branches (sucursal_id 0) or the employee's
            ' branch.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM nom_prenomina_prestamos_diferidos d " &
                    "INNER JOIN nom_empleados e ON e.id = d.empleado_id " &
                    "WHERE d.id=@id AND EXISTS (SELECT 1 FROM nom_prenominas p WHERE p.estado='CERRADA' AND p.periodo_id=d.periodo_id " &
                    "AND p.fecha_inicio=d.fecha_inicio AND p.fecha_fin=d.fecha_fin AND (p.sucursal_id=0 OR p.sucursal_id=e.sucursal_id))", cn)
                cmd.Parameters.AddWithValue("@id", id)
                ' The check and the update below use separate connections; the update runs only
                ' when no matching closed prenomina was found.
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("La prenomina de ese periodo ya esta cerrada: el diferimiento ya no se puede anular.")
            End Using
        End Using
        ' Deactivation is a soft delete: activo becomes FALSE, so ObtenerPrestamosDiferidos stops
        ' listing the row while it stays in the table.
        NominaPos.EjecutarPorId("UPDATE nom_prenomina_prestamos_diferidos SET activo=FALSE WHERE id=@id", id)
        Bitacora.RegistrarBitacora("ANULAR_DIFERIMIENTO_PRESTAMO", "nom_prenomina_prestamos_diferidos", id, "Diferimiento de descuento anulado.")
    End Sub

    ''' <summary>
    ''' Reestructura un prestamo activo:
    ''' <list type="bullet">
    ''' <item>Abono extra: baja el saldo que falta y queda registrado en el historial.</item>
    ''' <item>Sobreprestamo: aumenta el saldo y el monto total; el descuento por periodo no se toca.</item>
    ''' <item>Cambio de periodo y/o descuento: se actualiza el prestamo y se anota el cambio en el historial.</item>
    ''' </list>
    ''' Todo queda anotado en el historial del prestamo y en la bitacora.
    ''' </summary>
    Public Sub ReestructurarPrestamo(prestamoId As Integer, periodoId As Integer?, periodicidad As String,
                                     nuevoDescuento As Decimal, abonoExtra As Decimal, sobreprestamo As Decimal, motivo As String)
        ' The reason is required because it is copied into every movement and into the audit
        ' entry.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("El motivo es requerido para reestructurar un prestamo.")
        ' Zero is allowed for all three amounts and means "no change" for that part; only
        ' negatives are rejected.
        If abonoExtra < 0 OrElse sobreprestamo < 0 OrElse nuevoDescuento < 0 Then Throw New ArgumentException("Los importes no pueden ser negativos.")

        Dim resultado As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim saldo As Decimal, montoTotal As Decimal, descuento As Decimal
                Dim periodoActualId As Integer? = Nothing
                Dim periodicidadActual As String = ""
                ' All current values are read under a row lock, so the checks and the recalculated
                ' balances below cannot race with a payment or another restructure.
                Using cmd As New NpgsqlCommand("SELECT saldo_pendiente, monto_total, monto_descuento, periodo_id, COALESCE(periodicidad,'') " &
                        "FROM nom_prestamos WHERE id=@id AND estado='ACTIVO' FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("El prestamo no existe o ya no esta activo.")
                        saldo = dr.GetDecimal(0) : montoTotal = dr.GetDecimal(1) : descuento = dr.GetDecimal(2)
                        ' periodo_id may be NULL, in which case periodoActualId stays Nothing.
                        If Not dr.IsDBNull(3) Then periodoActualId = dr.GetInt32(3)
                        periodicidadActual = dr.GetString(4)
                    End Using
                End Using

                ' The extra payment is checked against the balance before any additional lending.
                ' Example: with 800 pending, a payment of 900 throws even if 500 of extra lending
                ' is also requested.
                If abonoExtra > saldo Then Throw New InvalidOperationException("El abono extra (" & abonoExtra.ToString("N2") & ") es mayor al saldo pendiente (" & saldo.ToString("N2") & ").")

                ' A period change needs a positive id that differs from the current one. When the
                ' current period is NULL it compares as 0, so any positive id counts as a change.
                Dim cambiaPeriodo = periodoId.GetValueOrDefault() > 0 AndAlso Not (periodoId.GetValueOrDefault() = periodoActualId.GetValueOrDefault())
                ' A discount of 0 means "keep the current one"; an equal amount is not treated as
                ' a change.
                Dim cambiaDescuento = nuevoDescuento > 0 AndAlso nuevoDescuento <> descuento
                Dim conAbono = abonoExtra > 0
                Dim conSobre = sobreprestamo > 0
                ' A call that would change nothing is rejected, so no empty movements or log
                ' entries are written.
                If Not cambiaPeriodo AndAlso Not cambiaDescuento AndAlso Not conAbono AndAlso Not conSobre Then
                    Throw New InvalidOperationException("No hay cambios que aplicar.")
                End If

                Dim saldoNuevo = saldo, montoTotalNuevo = montoTotal

                ' The payment is applied before the additional lending. Example: 1000 pending, a
                ' 200 payment and 500 of extra lending give 800 after the AJUSTE_SALDO row, then
                ' 1300 after the CARGO row, and the total grows by 500.
                If conAbono Then
                    saldoNuevo = Math.Max(0D, saldoNuevo - abonoExtra)
                    EscribirMovimiento(cn, tx, prestamoId, "AJUSTE_SALDO", abonoExtra, saldoNuevo, "REESTRUCTURA", "Abono extra. " & motivo.Trim())
                End If
                ' Extra lending raises both the pending balance and monto_total, but leaves the
                ' per-period discount as it was unless a new discount is also given.
                If conSobre Then
                    saldoNuevo += sobreprestamo
                    montoTotalNuevo += sobreprestamo
                    EscribirMovimiento(cn, tx, prestamoId, "CARGO", sobreprestamo, saldoNuevo, "SOBREPRESTAMO", "Sobreprestamo. " & motivo.Trim())
                End If

                ' Each new value falls back to the current one when its change flag is off. The
                ' periodicity is taken from the argument only on a period change, with Nothing
                ' becoming an empty string.
                Dim descuentoNuevo = If(cambiaDescuento, nuevoDescuento, descuento)
                Dim periodoNuevoId = If(cambiaPeriodo, periodoId, periodoActualId)
                Dim periodicidadNueva = If(cambiaPeriodo, If(periodicidad, ""), periodicidadActual)

                ' The cap uses the new total. Example: a 1000 loan with 500 of extra lending
                ' allows a discount of up to 1500. Throwing here rolls back the movements already
                ' written in this transaction.
                If descuentoNuevo > montoTotalNuevo Then Throw New InvalidOperationException("El descuento por periodo no puede ser mayor al prestamo completo.")
                ' A single UPDATE writes every new value. The ajuste_pendiente handling is the
                ' same as in CambiarDescuentoPrestamo, and there is no estado filter because the
                ' row was already locked as ACTIVO.
                Using cmd As New NpgsqlCommand("UPDATE nom_prestamos SET saldo_pendiente=@s, monto_total=@mt, monto_descuento=@md, " &
                        "periodo_id=@p, periodicidad=@per, estado=@est, " &
                        "ajustado_por=CASE WHEN ajuste_pendiente THEN @u ELSE ajustado_por END, " &
                        "ajustado_en=CASE WHEN ajuste_pendiente THEN CURRENT_TIMESTAMP ELSE ajustado_en END, " &
                        "ajuste_pendiente=FALSE WHERE id=@id", cn, tx)
                    cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(Sesion.UsuarioActualID > 0, CObj(Sesion.UsuarioActualID), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@s", saldoNuevo)
                    cmd.Parameters.AddWithValue("@mt", montoTotalNuevo)
                    cmd.Parameters.AddWithValue("@md", descuentoNuevo)
                    cmd.Parameters.AddWithValue("@p", NominaPos.Opcional(periodoNuevoId))
                    cmd.Parameters.AddWithValue("@per", periodicidadNueva)
                    ' A restructure can settle the loan. Example: 300 pending with a 300 extra
                    ' payment and no extra lending leaves 0, so the loan becomes LIQUIDADO.
                    cmd.Parameters.AddWithValue("@est", If(saldoNuevo <= 0, "LIQUIDADO", "ACTIVO"))
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    cmd.ExecuteNonQuery()
                End Using

                ' One history row with importe 0 records period and discount changes together. Its
                ' type is CAMBIO_PERIODO whenever the period changed, even if the discount changed
                ' too. The discount always appears in the detail, even when it is unchanged.
                If cambiaPeriodo OrElse cambiaDescuento Then
                    Dim detalle = ""
                    If cambiaPeriodo Then detalle &= "Periodo: " & periodicidadActual & " -> " & periodicidadNueva & ". "
                    detalle &= "Descuento: " & descuento.ToString("N2") & " -> " & descuentoNuevo.ToString("N2") & ". " & motivo.Trim()
                    EscribirMovimiento(cn, tx, prestamoId, If(cambiaPeriodo, "CAMBIO_PERIODO", "AJUSTE_DESCUENTO"), 0D, saldoNuevo, "REESTRUCTURA", detalle)
                End If

                ' The summary is built inside the transaction from the values actually written,
                ' and it is logged only after the commit below.
                resultado = "Reestructuracion. Saldo " & saldo.ToString("N2") & " -> " & saldoNuevo.ToString("N2") &
                            "; descuento " & descuento.ToString("N2") & " -> " & descuentoNuevo.ToString("N2") &
                            If(cambiaPeriodo, "; periodo " & periodicidadActual & " -> " & periodicidadNueva, "") &
                            If(conAbono, "; abono extra " & abonoExtra.ToString("N2"), "") &
                            If(conSobre, "; sobreprestamo " & sobreprestamo.ToString("N2") & " (monto " & montoTotal.ToString("N2") & " -> " & montoTotalNuevo.ToString("N2") & ")", "") &
                            ". Motivo: " & motivo.Trim()
                tx.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("REESTRUCTURAR_PRESTAMO", "nom_prestamos", prestamoId, resultado)
    End Sub

    Private Sub EscribirMovimiento(cn As NpgsqlConnection, tx As NpgsqlTransaction, prestamoId As Integer,
                                   tipo As String, importe As Decimal, saldoDespues As Decimal, referencia As String, observaciones As String)
        Using cmd As New NpgsqlCommand("INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
                "saldo_despues, referencia, observaciones) VALUES (@id, CURRENT_DATE, @t, @i, @s, @r, LEFT(@o, 255))", cn, tx)
            cmd.Parameters.AddWithValue("@id", prestamoId)
            cmd.Parameters.AddWithValue("@t", tipo)
            cmd.Parameters.AddWithValue("@i", importe)
            cmd.Parameters.AddWithValue("@s", saldoDespues)
            cmd.Parameters.AddWithValue("@r", referencia)
            cmd.Parameters.AddWithValue("@o", observaciones)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ============================================================
    '  Adelantos a empleado (nom_adelantos / nom_adelantos_movimientos)
    ' ============================================================
    Public Function ObtenerAdelantos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        ' Same filter pattern as the loan list, but the branch filter and the session fragment use
        ' the advance's own sucursal_id, not the employee's.
        Dim sql As String =
            "SELECT a.id, a.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "e.numero_empleado, a.sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
            "a.fecha, a.cantidad, a.estado, a.aplicado, a.postergado, a.fecha_nomina_inicio, a.fecha_nomina_fin, " &
            "a.aplicado_at, COALESCE(a.observaciones,'') AS observaciones " &
            "FROM nom_adelantos a " &
            "INNER JOIN nom_empleados e ON e.id = a.empleado_id " &
            "LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id " &
            "WHERE 1=1 " &
            If(empleadoId > 0, "AND a.empleado_id=@e ", "") &
            If(sucursalId > 0, "AND a.sucursal_id=@s ", "") &
            If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", "AND a.estado=@estado ") &
            Sesion.FragmentoFiltroSucursales("a.sucursal_id") &
            " ORDER BY a.fecha DESC, a.id DESC"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Da de alta un adelanto y le amarra la nomina en la que se va a descontar: la del periodo que contiene
    ''' su fecha o, si esa ya esta cerrada, la siguiente abierta. Registra la salida en tesoreria.
    ''' </summary>
    Public Function CrearAdelanto(dto As AdelantoEmpleadoDTO) As Integer
        ' Only a positive amount is accepted; the payroll window is chosen below from the date and
        ' the branch settings.
        If dto.Cantidad <= 0 Then Throw New ArgumentException("El adelanto tiene que ser mayor a cero.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' cfg is a two-item tuple from the branch's period settings; both items are passed to
            ' every period helper call.
            Dim cfg = NominaPrenominaPos.ObtenerConfiguracionPeriodo(dto.SucursalId)
            Dim rango = NominaPrenominaPos.PeriodoQueContiene(dto.Fecha, cfg.Item1, cfg.Item2)
            ' El adelanto nace en la nomina del periodo que contiene su fecha.
            ' Si esa ya esta cerrada, pasa a la siguiente (hasta 60 periodos).
            Dim guardas = 0
            ' The loop moves forward while the chosen window's prenomina is closed, at most 60
            ' times. Example: if the period containing the date and the next one are both closed,
            ' the advance lands in the third. After 60 steps the last window is used even if it is
            ' still closed.
            Do While PeriodoCerrado(cn, dto.SucursalId, rango.Item1, rango.Item2) AndAlso guardas < 60
                rango = NominaPrenominaPos.SiguientePeriodo(rango.Item2, cfg.Item1, cfg.Item2)
                guardas += 1
            Loop

            Dim nuevoId As Integer
            ' A new advance starts as ACTIVO and not applied, carrying the chosen window in
            ' fecha_nomina_inicio/fin, which the reopen and revert operations later rewrite.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_adelantos (empleado_id, sucursal_id, fecha, cantidad, observaciones, " &
                        "estado, aplicado, fecha_nomina_inicio, fecha_nomina_fin) " &
                        "VALUES (@e,@s,@f,@c,@obs,'ACTIVO',FALSE,@ni,@nf) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                cmd.Parameters.AddWithValue("@f", dto.Fecha)
                cmd.Parameters.AddWithValue("@c", dto.Cantidad)
                cmd.Parameters.AddWithValue("@obs", NominaPos.TextoOpcional(dto.Observaciones))
                cmd.Parameters.AddWithValue("@ni", rango.Item1)
                cmd.Parameters.AddWithValue("@nf", rango.Item2)
                nuevoId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Advance movements have no balance column. The ALTA row notes which payroll will
            ' discount it, using the same window that was just stored.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_adelantos_movimientos (adelanto_id, fecha_movimiento, tipo, importe, " &
                        "referencia, observaciones) VALUES (@id,@f,'ALTA',@c,'ALTA-' || @id,@obs)", cn)
                cmd.Parameters.AddWithValue("@id", nuevoId)
                cmd.Parameters.AddWithValue("@f", dto.Fecha)
                cmd.Parameters.AddWithValue("@c", dto.Cantidad)
                cmd.Parameters.AddWithValue("@obs", "Se descontara en la nomina del " & rango.Item1.ToString(FormatoPos.FormatoFecha) & " al " & rango.Item2.ToString(FormatoPos.FormatoFecha))
                cmd.ExecuteNonQuery()
            End Using

            ' Nothing is passed for the transaction, so the treasury outflow runs on the same
            ' connection without a transaction; its Boolean result only changes the audit text.
            Dim movimientoCaja = PuenteOperativoPos.RegistrarSalidaTesoreria(cn, Nothing, dto.Cantidad,
                "Adelanto a empleado #" & dto.EmpleadoId, Sesion.UsuarioActualID, Nothing)
            Bitacora.RegistrarBitacora("ALTA_ADELANTO", "nom_adelantos", nuevoId,
                "Adelanto de " & dto.Cantidad.ToString("N2") & " asignado al periodo " & rango.Item1.ToString(FormatoPos.FormatoFecha) &
                " - " & rango.Item2.ToString(FormatoPos.FormatoFecha) & "." &
                If(movimientoCaja, " Salida registrada en tesoreria.", ""))
            Return nuevoId
        End Using
    End Function

    ''' <summary>Cancela un adelanto que todavia no se aplica en ninguna nomina (hay que decir por que).</summary>
    Public Sub CancelarAdelanto(id As Integer, motivo As String)
        ' A blank reason is rejected before the database is touched.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Cancelar un adelanto exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only ACTIVO advances not yet applied in a payroll can be cancelled, and the reason
            ' is appended to the observations the same way as for loans.
            Using cmd As New NpgsqlCommand("UPDATE nom_adelantos SET estado='CANCELADO', " &
                    "observaciones=COALESCE(observaciones,'') || ' | Cancelado: ' || @m, updated_at=now() " &
                    "WHERE id=@id AND estado='ACTIVO' AND NOT aplicado", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Solo se pueden cancelar adelantos activos que todavia no se hayan aplicado en una nomina.")
            End Using
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_ADELANTO", "nom_adelantos", id, "Cancelacion. Motivo: " & motivo.Trim())
    End Sub

    ''' <summary>
    ''' Revierte la prorroga de un adelanto no aplicado: lo regresa a la nomina del periodo de su fecha.
    ''' </summary>
    Public Sub RevertirProrrogaAdelanto(id As Integer)
        ' Only advances not yet applied are found; their branch and date are needed to recompute
        ' the window.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sucursalId = 0
            Dim fecha As Date
            Using e As New NpgsqlCommand("SELECT sucursal_id, fecha FROM nom_adelantos WHERE id=@id AND NOT aplicado", cn)
                e.Parameters.AddWithValue("@id", id)
                Using dr = e.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("El adelanto no existe o ya se aplico.")
                    sucursalId = dr.GetInt32(0) : fecha = dr.GetDateTime(1).Date
                End Using
            End Using
            ' The window is reset to the period that contains the advance's own date and
            ' postergado is cleared; this method does not walk past closed periods the way
            ' CrearAdelanto does.
            Dim cfg = NominaPrenominaPos.ObtenerConfiguracionPeriodo(sucursalId)
            Dim r = NominaPrenominaPos.PeriodoQueContiene(fecha, cfg.Item1, cfg.Item2)
            Using r1 As New NpgsqlCommand("UPDATE nom_adelantos SET postergado=FALSE, fecha_nomina_inicio=@i, " &
                    "fecha_nomina_fin=@f, updated_at=now() WHERE id=@id", cn)
                r1.Parameters.AddWithValue("@i", r.Item1)
                r1.Parameters.AddWithValue("@f", r.Item2)
                r1.Parameters.AddWithValue("@id", id)
                r1.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reabre un adelanto ya aplicado o cancelado para que vuelva a cobrarse en una nomina abierta. Se le
    ''' recalcula a que nomina va: la del periodo de su fecha, pero si esa ya esta cerrada se le sube a la
    ''' siguiente. No se permite si ya se desconto en una nomina cerrada. Se registra un movimiento REABIERTO.
    ''' </summary>
    ''' <param name="id">Id del adelanto a reabrir.</param>
    ''' <param name="motivo">Causa de la reapertura (justificativo, no bloquea la operacion). Se graba en la
    ''' bitacora del adelanto y en las observaciones del movimiento.</param>
    Public Sub ReabrirAdelanto(id As Integer, motivo As String)
        ' The read, both updates and the REABIERTO movement share one transaction, and the advance
        ' row is locked while the new window is chosen.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim sucursalId = 0, importe As Decimal = 0D
                Dim fecha As Date
                Dim estado = "", aplicado = False
                Dim inicio As Date? = Nothing, fin As Date? = Nothing
                ' All fields are read in one locked query; the window dates may be NULL and are
                ' then left as Nothing.
                Using e As New NpgsqlCommand("SELECT sucursal_id, fecha, estado, aplicado, fecha_nomina_inicio, fecha_nomina_fin, cantidad " &
                        "FROM nom_adelantos WHERE id=@id FOR UPDATE", cn, tx)
                    e.Parameters.AddWithValue("@id", id)
                    Using dr = e.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("El adelanto no existe.")
                        sucursalId = dr.GetInt32(0) : fecha = dr.GetDateTime(1).Date
                        estado = dr.GetString(2) : aplicado = dr.GetBoolean(3)
                        If Not dr.IsDBNull(4) Then inicio = dr.GetDateTime(4).Date
                        If Not dr.IsDBNull(5) Then fin = dr.GetDateTime(5).Date
                        importe = dr.GetDecimal(6)
                    End Using
                End Using
                ' An advance that is ACTIVO and not applied is already waiting to be collected, so
                ' reopening it would change nothing.
                If estado = "ACTIVO" AndAlso Not aplicado Then
                    Throw New InvalidOperationException("El adelanto ya esta pendiente de cobro.")
                End If
                ' An advance that was applied in a window whose prenomina is already closed is
                ' refused, because collecting it again would discount it twice.
                If aplicado AndAlso inicio.HasValue AndAlso fin.HasValue AndAlso PeriodoCerrado(cn, sucursalId, inicio.Value, fin.Value) Then
                    Throw New InvalidOperationException("Ese adelanto ya se desconto en una nomina cerrada (" & inicio.Value.ToString(FormatoPos.FormatoFecha) & " - " & fin.Value.ToString(FormatoPos.FormatoFecha) & "). Reabre primero esa prenomina; si no, se cobraria dos veces.")
                End If
                ' The new window is chosen with the same rule as in CrearAdelanto: the period
                ' containing the date, moved forward while closed, for at most 60 steps.
                Dim cfg = NominaPrenominaPos.ObtenerConfiguracionPeriodo(sucursalId)
                Dim r = NominaPrenominaPos.PeriodoQueContiene(fecha, cfg.Item1, cfg.Item2)
                Dim guardas = 0
                Do While PeriodoCerrado(cn, sucursalId, r.Item1, r.Item2) AndAlso guardas < 60
                    r = NominaPrenominaPos.SiguientePeriodo(r.Item2, cfg.Item1, cfg.Item2)
                    guardas += 1
                Loop
                ' Reopening clears the applied flag and timestamp, restores ACTIVO, clears
                ' postergado and stores the new window in one statement.
                Using r1 As New NpgsqlCommand("UPDATE nom_adelantos SET aplicado=FALSE, aplicado_at=NULL, estado='ACTIVO', " &
                        "postergado=FALSE, fecha_nomina_inicio=@i, fecha_nomina_fin=@f, updated_at=now() WHERE id=@id", cn, tx)
                    r1.Parameters.AddWithValue("@i", r.Item1)
                    r1.Parameters.AddWithValue("@f", r.Item2)
                    r1.Parameters.AddWithValue("@id", id)
                    r1.ExecuteNonQuery()
                End Using
                ' The REABIERTO movement has importe 0 because no money moves; the optional reason
                ' is added to its text only when it is not blank.
                Using cmd As New NpgsqlCommand("INSERT INTO nom_adelantos_movimientos (adelanto_id, fecha_movimiento, tipo, importe, " &
                        "referencia, observaciones) VALUES (@id, CURRENT_DATE, 'REABIERTO', 0, 'REAPERTURA', @obs)", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@obs", "Adelanto reabierto y pendiente de cobro en la nomina del " & r.Item1.ToString(FormatoPos.FormatoFecha) & " al " & r.Item2.ToString(FormatoPos.FormatoFecha) & If(String.IsNullOrWhiteSpace(motivo), "", ". Motivo: " & motivo.Trim()))
                    cmd.ExecuteNonQuery()
                End Using

                tx.Commit()
            End Using
        End Using
        ' The audit entry runs only after commit, and the reason is optional here, unlike the
        ' cancel operations.
        Bitacora.RegistrarBitacora("REABRIR_ADELANTO", "nom_adelantos", id, "Reapertura de adelanto." & If(String.IsNullOrWhiteSpace(motivo), "", " Motivo: " & motivo.Trim()))
    End Sub

    ''' <summary>
    ''' Lists an advance's history chronologically, with id breaking ties between rows from the same
    ''' day.
    ''' </summary>
    Public Function ObtenerMovimientosAdelanto(adelantoId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, fecha_movimiento, tipo, importe, COALESCE(referencia,'') AS referencia, " &
                    "COALESCE(observaciones,'') AS observaciones, created_at " &
                    "FROM nom_adelantos_movimientos WHERE adelanto_id=@a ORDER BY fecha_movimiento, id", cn)
                cmd.Parameters.AddWithValue("@a", adelantoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Indica si ya hay una prenomina cerrada de esa sucursal para ese rango de fechas.</summary>
    Friend Function PeriodoCerrado(cn As NpgsqlConnection, sucursalId As Integer, inicio As Date, fin As Date) As Boolean
        ' A window counts as closed only when a CERRADA prenomina for that branch has exactly
        ' these dates and the branch's default period id, or period id 1 when the branch has no
        ' config row. It runs on the caller's connection.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM nom_prenominas WHERE sucursal_id=@s AND fecha_inicio=@i AND fecha_fin=@f " &
                "AND estado='CERRADA' AND periodo_id=COALESCE((SELECT periodo_default_id FROM nom_sucursal_config WHERE sucursal_id=@s),1)", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ' ============================================================
    '  Vacaciones (nom_vacaciones)
    ' ============================================================
    Public Function ObtenerVacaciones(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        ' Same filter pattern as the other lists. The text columns turn tipo and the two flags
        ' into labels, and sorting by estado first keeps each state's rows together.
        Dim sql As String =
            "SELECT v.id, v.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "e.numero_empleado, v.sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
            "v.fecha_inicio, v.fecha_fin, v.dias, v.tipo, " &
            "CASE v.tipo WHEN 'PAGADAS' THEN 'Pagadas' WHEN 'PRIMA' THEN 'Prima' ELSE 'Gozadas' END AS tipo_texto, " &
            "v.monto, v.estado, v.tomada, v.pagada, " &
            "CASE WHEN v.tomada THEN 'Si' ELSE 'No' END AS tomada_texto, " &
            "CASE WHEN v.pagada THEN 'Si' ELSE 'No' END AS pagada_texto, " &
            "v.tomada_at, v.pagada_at, COALESCE(v.motivo_cancelacion,'') AS motivo_cancelacion, " &
            "COALESCE(v.observaciones,'') AS observaciones, v.usuario " &
            "FROM nom_vacaciones v " &
            "INNER JOIN nom_empleados e ON e.id = v.empleado_id " &
            "LEFT JOIN sis_sucursales s ON s.id = v.sucursal_id " &
            "WHERE 1=1 " &
            If(empleadoId > 0, "AND v.empleado_id=@e ", "") &
            If(sucursalId > 0, "AND v.sucursal_id=@s ", "") &
            If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", "AND v.estado=@estado ") &
            Sesion.FragmentoFiltroSucursales("v.sucursal_id") &
            " ORDER BY v.estado, v.fecha_inicio DESC, empleado, v.id DESC"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Captura unas vacaciones. Solo se registran; si no se indican los dias, se cuentan del rango de fechas.
    ''' </summary>
    ''' <returns>El id de las vacaciones registradas.</returns>
    ''' <exception cref="ArgumentException">El rango de fechas esta mal.</exception>
    ''' <exception cref="InvalidOperationException">Las fechas se sobreponen con otras vacaciones ya activas del mismo trabajador.</exception>
    Public Function CrearVacacion(dto As VacacionEmpleadoDTO) As Integer
        ' Equal start and end dates are allowed and mean a single day.
        If dto.FechaFin < dto.FechaInicio Then Throw New ArgumentException("La fecha final no puede ser anterior a la inicial.")
        ' A positive Dias from the DTO wins; otherwise the range is counted inclusively. Example:
        ' from the 10th to the 14th gives 4 days of difference plus 1, so 5.
        Dim dias = If(dto.Dias > 0, dto.Dias, CInt((dto.FechaFin - dto.FechaInicio).TotalDays) + 1)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Two ranges overlap when each starts on or before the other's end. Example: an active
            ' vacation from the 10th to the 15th blocks a new one from the 14th to the 20th,
            ' because 10 <= 20 and 15 >= 14. Cancelled vacations are ignored.
            Using chk As New NpgsqlCommand("SELECT COUNT(*) FROM nom_vacaciones WHERE empleado_id=@e AND estado='ACTIVO' " &
                    "AND fecha_inicio <= @f AND fecha_fin >= @i", cn)
                chk.Parameters.AddWithValue("@e", dto.EmpleadoId)
                chk.Parameters.AddWithValue("@i", dto.FechaInicio)
                chk.Parameters.AddWithValue("@f", dto.FechaFin)
                If Convert.ToInt64(chk.ExecuteScalar()) > 0 Then
                    Throw New InvalidOperationException("Ya hay vacaciones activas de este empleado que se traslapan con esas fechas.")
                End If
            End Using

            Dim nuevoId As Integer
            Using cmd As New NpgsqlCommand("INSERT INTO nom_vacaciones (empleado_id, sucursal_id, fecha_inicio, fecha_fin, dias, " &
                    "tipo, monto, estado, observaciones, usuario_id, usuario) " &
                    "VALUES (@e,@s,@i,@f,@d,@t,@m,'ACTIVO',@obs,@uid,@usr) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                cmd.Parameters.AddWithValue("@i", dto.FechaInicio)
                cmd.Parameters.AddWithValue("@f", dto.FechaFin)
                cmd.Parameters.AddWithValue("@d", dias)
                ' A missing tipo is stored as GOZADAS, which the list labels 'Gozadas'.
                cmd.Parameters.AddWithValue("@t", If(dto.Tipo, "GOZADAS"))
                cmd.Parameters.AddWithValue("@m", dto.Monto)
                cmd.Parameters.AddWithValue("@obs", NominaPos.TextoOpcional(dto.Observaciones))
                ' The user id is stored as NULL when there is no positive id, and the user name as
                ' an empty string when it is Nothing.
                cmd.Parameters.AddWithValue("@uid", If(Sesion.Actual.UsuarioActualID > 0, CObj(Sesion.Actual.UsuarioActualID), DBNull.Value))
                cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                nuevoId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            Return nuevoId
        End Using
    End Function

    ''' <summary>Marca unas vacaciones como tomadas o como pagadas. Solo pasa una vez.</summary>
    Public Sub MarcarVacacion(id As Integer, comoTomada As Boolean)
        ' campo can only be one of two fixed column names, and the interpolated SQL builds both
        ' the flag and its matching _at column from it.
        Dim campo = If(comoTomada, "tomada", "pagada")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The NOT {campo} condition makes each mark one-shot: a second call matches no row and
            ' throws, and only ACTIVO vacations can be marked.
            Using cmd As New NpgsqlCommand($"UPDATE nom_vacaciones SET {campo}=TRUE, {campo}_at=now(), updated_at=now() " &
                    $"WHERE id=@id AND estado='ACTIVO' AND NOT {campo}", cn)
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ya estaba marcada, o las vacaciones no estan activas.")
            End Using
        End Using
        Bitacora.RegistrarBitacora(If(comoTomada, "VACACION_TOMADA", "VACACION_PAGADA"), "nom_vacaciones", id, "Marcada como " & campo & ".")
    End Sub

    ''' <summary>Cancela unas vacaciones todavia no tomadas ni pagadas (hay que decir por que).</summary>
    Public Sub CancelarVacacion(id As Integer, motivo As String)
        ' A blank reason is rejected; the trimmed reason goes to motivo_cancelacion and to the
        ' log.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Cancelar unas vacaciones exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Vacations already taken or paid cannot be cancelled, and an already cancelled row no
            ' longer matches the ACTIVO condition.
            Using cmd As New NpgsqlCommand("UPDATE nom_vacaciones SET estado='CANCELADO', motivo_cancelacion=@m, updated_at=now() " &
                    "WHERE id=@id AND estado='ACTIVO' AND NOT tomada AND NOT pagada", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException("Solo se pueden cancelar vacaciones activas que no se hayan tomado ni pagado.")
                End If
            End Using
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_VACACION", "nom_vacaciones", id, "Cancelacion. Motivo: " & motivo.Trim())
    End Sub

    ' ============================================================
    '  Permisos y faltas (nom_permisos_empleados)
    ' ============================================================

    ''' <summary>Lista de tipos de permiso disponibles para capturar (clave, nombre, con goce de sueldo).</summary>
    Public Function TiposDePermiso() As List(Of (Clave As String, Nombre As String, ConGoceSueldo As Boolean))
        ' This fixed list is the fallback whenever the configurable table cannot be used or
        ' returns nothing.
        Dim baseTipos As New List(Of (Clave As String, Nombre As String, ConGoceSueldo As Boolean)) From {
            ("CUMPLEANOS", "Dia de cumpleanos", True),
            ("FALTA_CON_GOCE", "Falta con goce de sueldo", True),
            ("FALTA_SIN_GOCE", "Falta sin goce de sueldo", False),
            ("INCAPACIDAD_CON_GOCE", "Incapacidad con goce de sueldo", True),
            ("INCAPACIDAD_SIN_GOCE", "Incapacidad sin goce de sueldo", False),
            ("RETARDO_JUSTIFICADO", "Retardo justificado", True)
        }

        ' Si tiene el modulo licenciado, usamos la tabla canonica (incluye lo que el
        ' usuario haya dado de alta) y caemos al base si no trajo nada.
        Try
            ' When the RECURSOS_HUMANOS module is missing or flagged False, the fixed list is
            ' returned. Any exception in this block is swallowed by the empty Catch, which also
            ' falls back to the fixed list.
            Dim licencias = AdminSistemaPos.ObtenerModulosLicenciados()
            If Not (licencias.ContainsKey("RECURSOS_HUMANOS") AndAlso licencias("RECURSOS_HUMANOS")) Then Return baseTipos
            Dim tabla = RhIncidenciaTiposPos.Listar("", True)
            ' The table's rows are projected into the same tuple shape, so callers such as
            ' CrearPermiso work the same way whichever source is used.
            Dim desdeTabla = (From t In tabla Select (t.Clave, t.Nombre, t.ConGoceSueldo)).ToList()
            If desdeTabla.Count > 0 Then Return desdeTabla
        Catch
        End Try

        Return baseTipos
    End Function

    ''' <summary>
    ''' Siembra en rh_incidencia_tipos las incidencias base que aqui no existen. Va con ON CONFLICT DO NOTHING
    ''' para no pisar la configuracion que ya exista.
    ''' </summary>
    Public Sub SembrarTiposIncidenciaBase()
        ' Each base type carries its pay, day-count and document flags; the two types that require
        ' documents are the incapacity ones.
        Dim tipos() As (Clave As String, Nombre As String, ConGoce As Boolean, ContarDia As Boolean, PideDocumento As Boolean) = {
            ("RETARDO_JUSTIFICADO", "Retardo justificado", True, True, False),
            ("CUMPLEANOS", "Dia de cumpleanos", True, True, False),
            ("FALTA_CON_GOCE", "Falta con goce de sueldo", True, True, False),
            ("FALTA_SIN_GOCE", "Falta sin goce de sueldo", False, False, False),
            ("INCAPACIDAD_CON_GOCE", "Incapacidad con goce de sueldo", True, True, True),
            ("INCAPACIDAD_SIN_GOCE", "Incapacidad sin goce de sueldo", False, False, True)
        }
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each t In tipos
                ' ON CONFLICT (clave) DO NOTHING makes the seeding repeatable: existing keys keep
                ' their configuration and only missing ones are inserted, each in its own
                ' statement.
                Using cmd As New NpgsqlCommand("INSERT INTO rh_incidencia_tipos (clave, nombre, afecta_asistencia, con_goce_sueldo, cuenta_como_dia_laborado, descuenta_septimo_dia, requiere_autorizacion, requiere_documento, afecta_imss, activo) VALUES (@c,@n,TRUE,@g,@d,FALSE,TRUE,@doc,@imss,TRUE) ON CONFLICT (clave) DO NOTHING", cn)
                    cmd.Parameters.AddWithValue("@c", t.Clave)
                    cmd.Parameters.AddWithValue("@n", t.Nombre)
                    cmd.Parameters.AddWithValue("@g", t.ConGoce)
                    cmd.Parameters.AddWithValue("@d", t.ContarDia)
                    cmd.Parameters.AddWithValue("@doc", t.PideDocumento)
                    ' afecta_imss is derived as the opposite of con goce. Example: FALTA_SIN_GOCE
                    ' is stored with afecta_imss TRUE, CUMPLEANOS with FALSE.
                    cmd.Parameters.AddWithValue("@imss", Not t.ConGoce)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Same filter pattern as the other lists, with the branch filter and session fragment on the
    ''' permission's own sucursal_id.
    ''' </summary>
    Public Function ObtenerPermisos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Dim sql As String =
            "SELECT p.id, p.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "e.numero_empleado, p.sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
            "p.tipo, p.con_goce_sueldo, p.fecha_inicio, p.fecha_fin, p.dias, p.estado, " &
            "COALESCE(p.motivo_cancelacion,'') AS motivo_cancelacion, " &
            "COALESCE(p.observaciones,'') AS observaciones, p.usuario " &
            "FROM nom_permisos_empleados p " &
            "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
            "LEFT JOIN sis_sucursales s ON s.id = p.sucursal_id " &
            "WHERE 1=1 " &
            If(empleadoId > 0, "AND p.empleado_id=@e ", "") &
            If(sucursalId > 0, "AND p.sucursal_id=@s ", "") &
            If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", "AND p.estado=@estado ") &
            Sesion.FragmentoFiltroSucursales("p.sucursal_id") &
            " ORDER BY p.fecha_inicio DESC, p.id DESC"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Da de alta un permiso o falta. El goce de sueldo se toma del tipo de permiso; si no se indican los
    ''' dias, se cuentan del rango de fechas.
    ''' </summary>
    ''' <returns>El id del permiso o falta registrado.</returns>
    ''' <exception cref="ArgumentException">El tipo es desconocido o el rango esta mal.</exception>
    Public Function CrearPermiso(dto As PermisoEmpleadoDTO) As Integer
        If dto.FechaFin < dto.FechaInicio Then Throw New ArgumentException("La fecha final no puede ser anterior a la inicial.")
        ' FirstOrDefault on a value tuple returns the default tuple when nothing matches, so an
        ' unknown or Nothing Tipo shows up as a Nothing Clave.
        Dim tipoInfo = TiposDePermiso().FirstOrDefault(Function(t) t.Clave = dto.Tipo)
        If tipoInfo.Clave Is Nothing Then Throw New ArgumentException("Tipo de permiso desconocido: " & If(dto.Tipo, "(vacio)"))
        ' Same inclusive day count as vacations. Example: a permission for a single day with Dias
        ' 0 counts 1.
        Dim dias = If(dto.Dias > 0, dto.Dias, CInt((dto.FechaFin - dto.FechaInicio).TotalDays) + 1)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim nuevoId As Integer
            Using cmd As New NpgsqlCommand("INSERT INTO nom_permisos_empleados (empleado_id, sucursal_id, tipo, con_goce_sueldo, " &
                    "fecha_inicio, fecha_fin, dias, estado, observaciones, usuario_id, usuario) " &
                    "VALUES (@e,@s,@t,@g,@i,@f,@d,'ACTIVO',@obs,@uid,@usr) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                cmd.Parameters.AddWithValue("@t", dto.Tipo)
                ' Whether the permission is paid comes from the matched type, not from the DTO, so
                ' it always agrees with the type list in use.
                cmd.Parameters.AddWithValue("@g", tipoInfo.ConGoceSueldo)
                cmd.Parameters.AddWithValue("@i", dto.FechaInicio)
                cmd.Parameters.AddWithValue("@f", dto.FechaFin)
                cmd.Parameters.AddWithValue("@d", dias)
                cmd.Parameters.AddWithValue("@obs", NominaPos.TextoOpcional(dto.Observaciones))
                cmd.Parameters.AddWithValue("@uid", If(Sesion.Actual.UsuarioActualID > 0, CObj(Sesion.Actual.UsuarioActualID), DBNull.Value))
                cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                nuevoId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            Return nuevoId
        End Using
    End Function

    ''' <summary>Cancela un permiso o falta ya capturado (hay que decir por que).</summary>
    Public Sub CancelarPermiso(id As Integer, motivo As String)
        ' A blank reason is rejected; unlike vacations, a permission can be cancelled whenever it
        ' is still ACTIVO.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Cancelar un permiso exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only ACTIVO rows are updated, so zero affected rows means the id does not exist or
            ' was already cancelled, and the error is thrown before anything is logged.
            Using cmd As New NpgsqlCommand("UPDATE nom_permisos_empleados SET estado='CANCELADO', motivo_cancelacion=@m, updated_at=now() " &
                    "WHERE id=@id AND estado='ACTIVO'", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException("El permiso no existe o ya estaba cancelado.")
                End If
            End Using
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_PERMISO", "nom_permisos_empleados", id, "Cancelacion. Motivo: " & motivo.Trim())
    End Sub

End Module
