' Handles the payment side of a prenomina for a point-of-sale system on PostgreSQL. It finds the
' expense concept a payment is charged to and describes where a paid payroll came from. It
' suggests which financial repositories can cover the net amount and saves the per-employee and
' per-concept detail. It also applies loan and advance deductions once at closing. Reabrir undoes
' a closing inside one transaction. Closing and reopening are linked by the text key "PRENOMINA-"
' plus the prenomina id. The deduction rows carry that key, and Reabrir finds and reverses exactly
' those rows by it.
Imports Npgsql

Partial Module NominaPrenominaPos

    ''' Concepto de gasto al que se carga el pago: debe ser del catalogo base de
    '''   la familia Nomina y estar activo. Si no hay, la nomina no se puede pagar
    '''   desde un repositorio.
    Friend Function ConceptoGastoPagoNomina(cn As NpgsqlConnection,
                                            tx As NpgsqlTransaction) As Integer
        ' Matches an active concept in an active family whose base key is NOMINA, with no
        ' nom_concepto_id link, by case-insensitive name. If several rows match, the lowest id
        ' wins.
        Using cmd As New NpgsqlCommand(
            "SELECT g.id FROM cat_conceptos_gasto g " &
            "JOIN cat_familias_gasto f ON f.id = g.familia_id " &
            "WHERE g.activo = true AND f.activo = true AND f.clave_base = @cb AND g.nom_concepto_id IS NULL AND LOWER(g.nombre) = LOWER(@n) " &
            "ORDER BY g.id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@cb", "NOMINA")
            cmd.Parameters.AddWithValue("@n", ConceptoPagoNomina)
            Dim v = cmd.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches. The DBNull check covers a NULL
            ' id. Either case stops the payment instead of charging it to a wrong concept.
            If v Is Nothing OrElse IsDBNull(v) Then
                Throw New InvalidOperationException(
                    "No existe el concepto de gasto 'Pago de nomina' activo en la familia Nomina " &
                    "(Tesoreria > Conceptos de gasto). Sin el no se puede pagar la nomina desde un repositorio.")
            End If
            ' Runs on the caller's connection and transaction, so the lookup sees rows the caller
            ' has not committed yet.
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' Cadena de salidas ligadas a un pago de nomina (sin las canceladas):
    ''' el "donde salio la nomina" para cuando hubo abonos combinados.
    Public Function DondeSalioLaNomina(prenominaId As Integer) As String
        ' One text line per non-cancelled payment, in payment id order.
        Dim l As New List(Of String)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The label is the repository name when there is one. Otherwise it is "Caja <code>
            ' (turno #n)" from the cash movement. In PostgreSQL, concatenating with a NULL session
            ' id gives NULL, so a payment with neither source gets an empty label.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(r.nombre, 'Caja ' || COALESCE(cc.codigo, '') || ' (turno #' || cm.caja_sesion_id || ')', ''), " &
                "COALESCE(r.tipo,''), p.importe " &
                "FROM nom_prenomina_pagos p " &
                " LEFT JOIN tes_repositorios_financieros r ON r.id = p.repositorio_id " &
                " LEFT JOIN ven_caja_movimientos cm ON cm.id = p.caja_movimiento_id " &
                " LEFT JOIN ven_caja_sesiones cs ON cs.id = cm.caja_sesion_id " &
                " LEFT JOIN cat_cajas cc ON cc.id = cs.caja_id " &
                "WHERE p.prenomina_id=@p AND NOT p.cancelado ORDER BY p.id", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' An empty type means no repository row joined, so the payment is
                        ' described as shift cash instead of a repository kind.
                        Dim tipo = rd.GetString(1)
                        l.Add("Salio de " & rd.GetString(0) & " (" &
                              If(tipo = "", "efectivo del turno", TesoreriaPos.TipoRepositorioLegible(tipo)) &
                              "): $" & FormatoPos.Moneda(rd.GetDecimal(2)))
                    End While
                End Using
            End Using
        End Using
        ' Returns an empty string when the prenomina has no non-cancelled payments.
        Return String.Join(Environment.NewLine, l)
    End Function

    ''' <summary>
    ''' Builds the list of repositories that may pay a net amount and a suggested split across them.
    ''' Balances the user may not see are hidden, but they still count for the suggestion.
    ''' </summary>
    Public Function ObtenerFuentesPago(sucursalId As Integer, neto As Decimal,
                                       usuarioId As Integer,
                                       veTodo As Boolean) As FuentesNominaDTO
        ' ExigeElegir is true only when the choose-sources setting is on and the leave-unpaid
        ' setting is off.
        Dim r As New FuentesNominaDTO() With {
            .Neto = Math.Round(neto, 2),
            .HayTesoreria = PuenteOperativoPos.HayTesoreria(),
            .ExigeElegir = CasillasInicialesPos.ValorInicial(ClaveElegirFuentes) AndAlso
                           Not CasillasInicialesPos.ValorInicial(ClaveDejarPorPagar)}
        ' Without treasury the result has no options and no suggestion, and Cubre keeps its
        ' default.
        If Not r.HayTesoreria Then Return r
        ' Ids of the books the user can see. It is filled only when veTodo is False, because with
        ' veTodo every balance is shown anyway.
        Dim visibles As New HashSet(Of Integer)()
        If Not veTodo Then
            For Each row As DataRow In TesoreriaPos.LibrosQueVe(usuarioId, False).Rows
                visibles.Add(Convert.ToInt32(row("id")))
            Next
        End If
        Dim saldos As New Dictionary(Of Integer, Decimal)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Takes active repositories of the branch or with no branch. Unless the
            ' pay-from-any-repository setting is on, it drops restricted repositories that have a
            ' responsible user or an authorized list when this user is neither. The order puts
            ' non-bank repositories first, and branch cash registers first among those. Non-bank
            ' repositories go by lowest balance and banks by highest balance, then by name. The
            ' suggestion loop below uses this order.
            Using cmd As New NpgsqlCommand(
                "SELECT r.id, r.nombre, r.tipo, r.saldo_actual FROM tes_repositorios_financieros r " &
                "WHERE r.activo = true AND (r.sucursal_id = @s OR r.sucursal_id IS NULL)  " &
                " AND (@cualquiera OR NOT (r.solo_responsable_saca           " &
                "           AND (r.responsable_usuario_id IS NOT NULL OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id))           " &
                "           AND r.responsable_usuario_id IS DISTINCT FROM @u           " &
                "           AND NOT EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u))) " &
                "ORDER BY (r.tipo <> 'BANCO') DESC, (r.tipo = 'CAJA_EFECTIVO_SUCURSAL') DESC,         " &
                " CASE WHEN r.tipo <> 'BANCO' THEN r.saldo_actual ELSE -r.saldo_actual END, r.nombre", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@cualquiera", CasillasInicialesPos.ValorInicial(ClavePagarDeCualquierRepositorio))
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim repId As Integer = rd.GetInt32(0)
                        Dim saldo As Decimal = rd.GetDecimal(3)
                        ' Saldo is Nothing when the user cannot see this repository's book, so the
                        ' screen can hide the figure.
                        r.Opciones.Add(New FuenteNominaOpcionDTO() With {
                            .RepositorioId = repId,
                            .Nombre = rd.GetString(1),
                            .Tipo = rd.GetString(2),
                            .EsCaja = rd.GetString(2) = "CAJA_EFECTIVO_SUCURSAL",
                            .Saldo = If(Not veTodo AndAlso Not visibles.Contains(repId),
                                        Nothing, CType(saldo, Decimal?)),
                            .Sugerido = 0D})
                        ' The real balance is kept apart so the suggestion below can use it even
                        ' when Saldo is hidden.
                        saldos(repId) = saldo
                    End While
                End Using
            End Using
        End Using
        ' Greedy split in list order. Example: net 1000 with cash 300, another repository at -50
        ' and a bank at 5000. The suggestions are 300, 0 (a negative balance counts as 0) and 700,
        ' leaving rest 0.
        Dim rest As Decimal = r.Neto
        For Each op In r.Opciones
            ' Once the net is covered, the remaining options keep a suggestion of 0.
            If rest <= 0 Then Exit For
            Dim disp As Decimal = Math.Max(saldos(op.RepositorioId), 0D)
            If disp > 0 Then
                op.Sugerido = Math.Min(disp, rest)
                rest -= op.Sugerido
            End If
        Next
        ' Example of a shortfall: net 1000 with only 300 available leaves rest 700. The warning
        ' then reports 700 missing.
        r.Cubre = (rest <= 0)
        If Not r.Cubre Then r.Aviso = "Los repositorios que puedes usar suman menos que el neto (" &
                                      FormatoPos.Moneda(r.Neto) & "): faltan " & FormatoPos.Moneda(rest) & "."
        Return r
    End Function

    Private Sub GuardarDetalle(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                               prenominaId As Integer, calculo As PrenominaCalculoDTO)
        ' Clears both detail tables for this prenomina before inserting, so saving the same
        ' prenomina again replaces rows instead of duplicating them. The concept rows are deleted
        ' first.
        For Each tablaDet In {"nom_prenomina_detalle_conceptos", "nom_prenomina_detalle"}
            Using d As New NpgsqlCommand($"DELETE FROM {tablaDet} WHERE prenomina_id=@p", cn, tx)
                d.Parameters.AddWithValue("@p", prenominaId)
                d.ExecuteNonQuery()
            End Using
        Next
        ' Writes one detail row per employee, followed by that employee's concept rows, all in the
        ' caller's transaction.
        For Each e In calculo.Empleados
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_prenomina_detalle (prenomina_id, empleado_id, sucursal_id, empleado, numero, sucursal, tipo_pago, " &
                "sueldo_base, dias_trabajados, faltas, justificadas, retardos, bonos, viajes, descuento_faltas, deducciones, prestamos, adelantos, neto) " &
                "VALUES (@p,@e,@s,@nom,@num,@suc,@tp,@base,@dt,@fal,@jus,@ret,@bon,@via,@df,@ded,@pre,@ade,@neto)", cn, tx)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", e.EmpleadoId)
                cmd.Parameters.AddWithValue("@s", e.SucursalId)
                cmd.Parameters.AddWithValue("@nom", e.Empleado)
                ' Nothing in the optional text fields is stored as an empty string.
                cmd.Parameters.AddWithValue("@num", If(e.Numero, ""))
                cmd.Parameters.AddWithValue("@suc", If(e.Sucursal, ""))
                cmd.Parameters.AddWithValue("@tp", If(e.TipoPago, ""))
                cmd.Parameters.AddWithValue("@base", e.SueldoBase)
                cmd.Parameters.AddWithValue("@dt", e.DiasTrabajados)
                cmd.Parameters.AddWithValue("@fal", e.Faltas)
                cmd.Parameters.AddWithValue("@jus", e.Justificadas)
                cmd.Parameters.AddWithValue("@ret", e.Retardos)
                cmd.Parameters.AddWithValue("@bon", e.Bonos)
                cmd.Parameters.AddWithValue("@via", e.Viajes)
                cmd.Parameters.AddWithValue("@df", e.DescuentoFaltas)
                cmd.Parameters.AddWithValue("@ded", e.Deducciones)
                cmd.Parameters.AddWithValue("@pre", e.Prestamos)
                cmd.Parameters.AddWithValue("@ade", e.Adelantos)
                cmd.Parameters.AddWithValue("@neto", e.Neto)
                cmd.ExecuteNonQuery()
            End Using
            ' Each concept row carries both the prenomina id and the employee id, and the delete
            ' above clears them by prenomina id.
            For Each c In e.Conceptos
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO nom_prenomina_detalle_conceptos (prenomina_id, empleado_id, concepto_id, concepto, tipo, origen, regla, " &
                    "tipo_calculo, factor_base, captura_valor, captura_factor, aprobado, editable_prenomina, importe, observacion, " &
                    "horas_extra, dias_horas_extra, tipo_horas_sat) " &
                    "VALUES (@p,@e,@c,@nom,@tipo,@ori,@reg,@tc,@fb,@cv,@cf,@apr,@ed,@imp,@obs,@he,@dhe,@ths)", cn, tx)
                    cmd.Parameters.AddWithValue("@p", prenominaId)
                    cmd.Parameters.AddWithValue("@e", e.EmpleadoId)
                    cmd.Parameters.AddWithValue("@c", c.ConceptoId)
                    cmd.Parameters.AddWithValue("@nom", If(c.Concepto, ""))
                    cmd.Parameters.AddWithValue("@tipo", If(c.Tipo, ""))
                    cmd.Parameters.AddWithValue("@ori", If(c.Origen, ""))
                    cmd.Parameters.AddWithValue("@reg", If(c.Regla, ""))
                    cmd.Parameters.AddWithValue("@tc", If(c.TipoCalculo, ""))
                    cmd.Parameters.AddWithValue("@fb", c.FactorBase)
                    cmd.Parameters.AddWithValue("@cv", c.CapturaValor)
                    cmd.Parameters.AddWithValue("@cf", c.CapturaFactor)
                    ' A missing approval or editable flag is stored as the text "No".
                    cmd.Parameters.AddWithValue("@apr", If(c.Aprobado, "No"))
                    cmd.Parameters.AddWithValue("@ed", If(c.EditablePrenomina, "No"))
                    cmd.Parameters.AddWithValue("@imp", c.Importe)
                    cmd.Parameters.AddWithValue("@obs", If(c.Observacion, ""))
                    ' Nullable overtime values become database NULL when they have no value.
                    cmd.Parameters.AddWithValue("@he",
                        If(c.HorasExtra.HasValue, CType(c.HorasExtra.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@dhe",
                        If(c.DiasHorasExtra.HasValue, CType(c.DiasHorasExtra.Value, Object), DBNull.Value))
                    ' Unlike the other text fields, an empty or missing TipoHorasSat is stored as
                    ' NULL, not as "".
                    cmd.Parameters.AddWithValue("@ths",
                        If(Not String.IsNullOrEmpty(c.TipoHorasSat), CType(c.TipoHorasSat, Object), DBNull.Value))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' Efecto lateral, una sola vez al cerrar: descuento de prestamos hasta
    ''' donde alcance el saldo y aplicacion de los adelantos del periodo (lo que
    ''' no quepa se conserva para la siguiente prenomina). Todo ligado a la
    ''' referencia de la prenomina con guarda de duplicado.
    ''' </summary>
    Private Sub AplicarDeduccionesCierre(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                          prenominaId As Integer, calculo As PrenominaCalculoDTO,
                                          inicio As Date, fin As Date)
        ' The same reference text is built in Reabrir, which relies on it to find and undo these
        ' deductions.
        Dim referencia As String = "PRENOMINA-" & prenominaId
        Dim obs As String = "Descuento de prenomina " & inicio.ToString(FormatoPos.FormatoFecha) &
                            " - " & fin.ToString(FormatoPos.FormatoFecha)
        For Each e In calculo.Empleados
            ' An employee with a zero or negative loan or advance amount gets no deduction of that
            ' kind.
            If e.Prestamos > 0 Then
                AplicarDescuentoPrestamos(cn, tx, e.EmpleadoId, referencia, obs, fin, e.Prestamos)
            End If
            If e.Adelantos > 0 Then
                AplicarAdelantos(cn, tx, e.EmpleadoId, referencia, obs, inicio, fin, e.Adelantos)
            End If
        Next
    End Sub

    Private Sub AplicarDescuentoPrestamos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                          empleadoId As Integer, referencia As String,
                                          observacion As String,
                                          fechaMovimiento As Date, techo As Decimal)
        ' Duplicate guard: if any loan movement of this employee already carries this reference,
        ' the whole loan step is skipped. Reabrir deletes those movements, so a later closing
        ' applies the deductions again.
        Using d As New NpgsqlCommand(
            "SELECT COUNT(*) FROM nom_prestamos_movimientos m INNER JOIN nom_prestamos p ON p.id = m.prestamo_id " &
            "WHERE p.empleado_id=@e AND m.referencia=@ref", cn, tx)
            d.Parameters.AddWithValue("@e", empleadoId)
            d.Parameters.AddWithValue("@ref", referencia)
            If Convert.ToInt64(d.ExecuteScalar()) > 0 Then Exit Sub
        End Using
        Dim prestamos As New List(Of (Id As Integer, Saldo As Decimal, Desc As Decimal))()
        ' Takes active loans with a pending balance granted on or before the movement date, oldest
        ' first, so older loans are paid down first.
        Using c As New NpgsqlCommand(
            "SELECT id, saldo_pendiente, monto_descuento FROM nom_prestamos " &
            "WHERE empleado_id=@e AND estado='ACTIVO' AND saldo_pendiente > 0 AND fecha_prestamo::date <= @fin " &
            "ORDER BY fecha_prestamo, id", cn, tx)
            c.Parameters.AddWithValue("@e", empleadoId)
            c.Parameters.AddWithValue("@fin", fechaMovimiento.Date)
            Using rd = c.ExecuteReader()
                While rd.Read()
                    prestamos.Add((rd.GetInt32(0), rd.GetDecimal(1), rd.GetDecimal(2)))
                End While
            End Using
        End Using
        ' techo is the loan amount the calculation assigned to this employee, and it caps what all
        ' loans together may take.
        Dim restante As Decimal = techo
        For Each p In prestamos
            If restante <= 0 Then Exit Sub
            ' Each loan takes the smallest of its installment, its balance and what is left of the
            ' cap. Example with a cap of 500: loan A (installment 300, balance 200) takes 200 and
            ' becomes LIQUIDADO. Loan B (installment 400, balance 1000) takes the remaining 300
            ' and stays ACTIVO with 700.
            Dim aplicar As Decimal = Math.Min(Math.Min(p.Desc, p.Saldo), restante)
            ' A loan with a zero installment is skipped without writing a movement.
            If aplicar <= 0 Then Continue For
            restante -= aplicar
            Dim nuevoSaldo As Decimal = p.Saldo - aplicar
            Using u As New NpgsqlCommand(
                "UPDATE nom_prestamos SET saldo_pendiente=@s, estado=@e WHERE id=@id", cn, tx)
                u.Parameters.AddWithValue("@s", nuevoSaldo)
                u.Parameters.AddWithValue("@e", If(nuevoSaldo <= 0, "LIQUIDADO", "ACTIVO"))
                u.Parameters.AddWithValue("@id", p.Id)
                u.ExecuteNonQuery()
            End Using
            ' The PAGO movement stores the amount and resulting balance under the prenomina
            ' reference. Reabrir adds this amount back to restore the balance.
            Using m As New NpgsqlCommand(
                "INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
                "VALUES (@id,@f,'PAGO',@imp,@saldo,@ref,@obs)", cn, tx)
                m.Parameters.AddWithValue("@id", p.Id)
                m.Parameters.AddWithValue("@f", fechaMovimiento)
                m.Parameters.AddWithValue("@imp", aplicar)
                m.Parameters.AddWithValue("@saldo", nuevoSaldo)
                m.Parameters.AddWithValue("@ref", referencia)
                m.Parameters.AddWithValue("@obs", observacion)
                m.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Aplica al cierre los adelantos del periodo que quepan en el techo del
    ''' empleado, y solo los que caben enteros (sin partir uno). Lo que no quepa
    ''' se conserva y se recalcula en la siguiente prenomina. Ligado a la
    ''' referencia de la prenomina, con guarda de duplicado.
    ''' </summary>
    Private Sub AplicarAdelantos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                 empleadoId As Integer, referencia As String,
                                 observacion As String,
                                 inicio As Date, fin As Date, techo As Decimal)
        ' The advances come in the order CargarAdelantosDelPeriodo returns them, and that order
        ' decides which ones fit.
        Dim adelantos As List(Of (Id As Integer, Cant As Decimal)) =
            CargarAdelantosDelPeriodo(cn, tx, empleadoId, inicio, fin)
        Dim aplicar As New List(Of Integer)()
        Dim acumulado As Decimal = 0D
        ' Only whole advances are taken, and one that does not fit is skipped while later ones may
        ' still fit. Example with a cap of 1000 and advances of 600, 500 and 300: it takes 600,
        ' skips 500 (the total would be 1100) and takes 300, for a total of 900.
        For Each a In adelantos
            If acumulado + a.Cant <= techo Then
                aplicar.Add(a.Id)
                acumulado += a.Cant
            End If
        Next
        ' If nothing fits, nothing is written and every advance stays pending for the next
        ' prenomina.
        If aplicar.Count = 0 Then Exit Sub
        ' The insert copies each advance's own amount. It only covers ids that belong to this
        ' employee and are still unapplied, and it skips any advance that already has an APLICADO
        ' movement with this reference.
        Using m As New NpgsqlCommand(
            "INSERT INTO nom_adelantos_movimientos (adelanto_id, fecha_movimiento, tipo, importe, referencia, observaciones) " &
            "SELECT a.id, @f, 'APLICADO', a.cantidad, @ref, @obs FROM nom_adelantos a " &
            "WHERE a.id = ANY(@ids) AND a.empleado_id=@e AND NOT a.aplicado " &
            "AND NOT EXISTS (SELECT 1 FROM nom_adelantos_movimientos m " &
            "                WHERE m.adelanto_id = a.id AND m.tipo='APLICADO' AND m.referencia=@ref)", cn, tx)
            ' The movement is dated at the end of the period.
            m.Parameters.AddWithValue("@f", fin)
            m.Parameters.AddWithValue("@ref", referencia)
            m.Parameters.AddWithValue("@obs", observacion)
            m.Parameters.AddWithValue("@e", empleadoId)
            m.Parameters.AddWithValue("@ids", aplicar.ToArray())
            m.ExecuteNonQuery()
        End Using
        ' Marks the advances as applied after their movements exist. The NOT aplicado filter
        ' leaves rows that were already applied untouched.
        Using u As New NpgsqlCommand(
            "UPDATE nom_adelantos SET aplicado=TRUE, estado='APLICADO', aplicado_at=now(), updated_at=now() " &
            "WHERE id = ANY(@ids) AND NOT aplicado", cn, tx)
            u.Parameters.AddWithValue("@ids", aplicar.ToArray())
            u.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reabre una prenomina cerrada (solo la ultima de su sucursal): restituye
    ''' el saldo de los prestamos descontados, revierte los adelantos aplicados
    ''' al cierre, cancela los gastos pagados regresando el dinero a su
    ''' repositorio y la deja en ABIERTA para recalcular. Si se pago desde una
    ''' caja de turno, se bloquea.
    ''' </summary>
    Public Function Reabrir(prenominaId As Integer, motivo As String) As String
        Dim detalle As String = ""
        ' A reason is mandatory, and it is copied into the expense cancellations and the log.
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New ArgumentException("Reabrir una prenomina cerrada exige un motivo.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim referencia As String = "PRENOMINA-" & prenominaId
                '---- Candado y validaciones de estado y de ultima ----
                Using s As New NpgsqlCommand(
                    "SELECT p.estado, (SELECT count(*) FROM nom_prenominas x " &
                    "WHERE x.sucursal_id = p.sucursal_id AND x.fecha_fin > p.fecha_fin) " &
                    "FROM nom_prenominas p WHERE p.id=@id FOR UPDATE", cn, tx)
                    s.Parameters.AddWithValue("@id", prenominaId)
                    Using rd = s.ExecuteReader()
                        If Not rd.Read() Then
                            Throw New InvalidOperationException("La prenomina no existe.")
                        End If
                        ' The state is compared without regard to case.
                        If Not String.Equals(rd.GetString(0), "CERRADA", StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidOperationException("La prenomina no esta cerrada.")
                        End If
                        ' Any later prenomina in the branch blocks the reopen.
                        If rd.GetInt64(1) > 0 Then
                            Throw New InvalidOperationException(
                                "Esta prenomina no es la ultima de esta sucursal: ya existe una prenomina " &
                                "posterior. Por seguridad solo se puede reabrir la ultima, para no dejar sin " &
                                "efecto lo que ya se calculo despues.")
                        End If
                    End Using
                End Using
                '---- Restituir prestamos y borrar sus movimientos --------
                Using r As New NpgsqlCommand(
                    "UPDATE nom_prestamos p SET saldo_pendiente = p.saldo_pendiente + m.importe, estado='ACTIVO' " &
                    "FROM nom_prestamos_movimientos m WHERE m.prestamo_id = p.id AND m.referencia=@ref", cn, tx)
                    r.Parameters.AddWithValue("@ref", referencia)
                    r.ExecuteNonQuery()
                End Using
                ' The movements are deleted only after the update has read their amounts. Deleting
                ' them first would leave the loan balances unrestored.
                Using d As New NpgsqlCommand(
                    "DELETE FROM nom_prestamos_movimientos WHERE referencia=@ref", cn, tx)
                    d.Parameters.AddWithValue("@ref", referencia)
                    d.ExecuteNonQuery()
                End Using
                '---- Revertir adelantos aplicados al cierre -----------------
                Using r As New NpgsqlCommand(
                    "UPDATE nom_adelantos a SET aplicado=FALSE, estado='ACTIVO', aplicado_at=NULL, updated_at=now() " &
                    "FROM nom_adelantos_movimientos m WHERE m.adelanto_id = a.id AND m.referencia=@ref", cn, tx)
                    r.Parameters.AddWithValue("@ref", referencia)
                    r.ExecuteNonQuery()
                End Using
                Using d As New NpgsqlCommand(
                    "DELETE FROM nom_adelantos_movimientos WHERE referencia=@ref", cn, tx)
                    d.Parameters.AddWithValue("@ref", referencia)
                    d.ExecuteNonQuery()
                End Using
                '---- Bloqueo duro: pagos en caja de turno -------------------
                Using c As New NpgsqlCommand(
                    "SELECT p.importe, cm.caja_sesion_id, COALESCE(cc.codigo,''), cm.id " &
                    "FROM nom_prenomina_pagos p " &
                    "JOIN ven_caja_movimientos cm ON cm.id = p.caja_movimiento_id " &
                    "JOIN ven_caja_sesiones cs ON cs.id = cm.caja_sesion_id " &
                    "LEFT JOIN cat_cajas cc ON cc.id = cs.caja_id " &
                    "WHERE p.prenomina_id=@p AND NOT p.cancelado ORDER BY p.id LIMIT 1", cn, tx)
                    c.Parameters.AddWithValue("@p", prenominaId)
                    Using rd = c.ExecuteReader()
                        If rd.Read() Then
                            Throw New InvalidOperationException(
                                "No se puede reabrir la nomina: " & FormatoPos.MonedaConSigno(rd.GetDecimal(0)) &
                                " se pagaron desde la caja " & rd.GetString(2) & " (turno #" & rd.GetInt64(1) &
                                ", movimiento #" & rd.GetInt64(3) & "). Cancela primero ese pago en esa caja " &
                                "(Depositos y retiros > Anular un movimiento) y luego reabre.")
                        End If
                    End Using
                End Using
                '---- Cancelar los gastos pagados y regresar el dinero ------
                Dim pagos As New List(Of Tuple(Of Integer, Long, Decimal))()
                ' Only payments backed by an expense document are cancelled here. The rows are
                ' locked while they are processed.
                Using c As New NpgsqlCommand(
                    "SELECT id, documento_id, importe FROM nom_prenomina_pagos " &
                    "WHERE prenomina_id=@p AND NOT cancelado AND documento_id IS NOT NULL ORDER BY id FOR UPDATE", cn, tx)
                    c.Parameters.AddWithValue("@p", prenominaId)
                    Using rd = c.ExecuteReader()
                        While rd.Read()
                            pagos.Add(Tuple.Create(rd.GetInt32(0), rd.GetInt64(1), rd.GetDecimal(2)))
                        End While
                    End Using
                End Using
                Dim regresos As New List(Of String)()
                Dim gastosCanceladosIds As New List(Of Long)()
                ' repSaca and montoRegreso are read back after each cancellation to report which
                ' repository got the money back and how much.
                For Each p In pagos
                    Dim repSaca As Integer? = Nothing
                    Dim montoRegreso As Decimal? = Nothing
                    Try
                        GastosPos.CancelarGastoEnTransaccion(cn, tx, p.Item2, Sesion.Actual.UsuarioActualID,
                                                             "Reapertura de nomina: " & motivo.Trim(),
                                                             repSaca, montoRegreso)
                    Catch ex As InvalidOperationException
                        Throw New InvalidOperationException(
                            "No se puede reabrir la nomina: el pago de " & FormatoPos.Moneda(p.Item3) &
                            " no se puede cancelar. " & ex.Message)
                    End Try
                    Using u As New NpgsqlCommand(
                        "UPDATE nom_prenomina_pagos SET cancelado=TRUE, cancelado_at=now() WHERE id=@id", cn, tx)
                        u.Parameters.AddWithValue("@id", p.Item1)
                        u.ExecuteNonQuery()
                    End Using
                    ' When the repository row is not found, no return line is added, but the
                    ' payment is still marked cancelled.
                    Using s As New NpgsqlCommand("SELECT nombre, tipo FROM tes_repositorios_financieros WHERE id=@id", cn, tx)
                        s.Parameters.AddWithValue("@id", repSaca.GetValueOrDefault())
                        Using rd = s.ExecuteReader()
                            If rd.Read() Then
                                regresos.Add("Regreso a " & rd.GetString(0) & " (" &
                                             TesoreriaPos.TipoRepositorioLegible(rd.GetString(1)) & "): $" &
                                             FormatoPos.Moneda(montoRegreso.GetValueOrDefault()))
                            End If
                        End Using
                    End Using
                    gastosCanceladosIds.Add(p.Item2)
                Next
                ' The result text has one line per amount returned to a repository.
                detalle = String.Join(Environment.NewLine, regresos)
                '---- Reabrir -------------------------------------------------
                Using u As New NpgsqlCommand(
                    "UPDATE nom_prenominas SET estado='ABIERTA', " &
                    "cerrado_usuario_id=NULL, cerrado_usuario=NULL, cerrado_at=NULL, cerrada_por_pagar=FALSE, " &
                    "updated_at=now() WHERE id=@id", cn, tx)
                    u.Parameters.AddWithValue("@id", prenominaId)
                    u.ExecuteNonQuery()
                End Using
                ' The log entries are written only after the commit, so a failed reopen leaves no
                ' log entries.
                tx.Commit()
                For Each gid In gastosCanceladosIds
                    Bitacora.RegistrarBitacora("CANCELAR_GASTO", "documentos", gid,
                                               "Motivo: Reapertura de nomina: " & motivo.Trim())
                Next
                ' The detail lines are joined with "; " so the log message stays on one line.
                Bitacora.RegistrarBitacora("REABRIR_PRENOMINA", "nom_prenominas", prenominaId,
                                           "Reapertura de prenomina cerrada. Motivo: " & motivo.Trim() &
                                           If(detalle <> "", ". " & detalle.Replace(Environment.NewLine, "; "), ""))
            End Using
        End Using
        ' Returns an empty string when no repository payments were cancelled.
        Return detalle
    End Function

End Module
