' Links the point-of-sale cash sessions with the payroll and treasury tables in PostgreSQL: cash
' shortages, loans, advances and vouchers become rows in nom_prestamos or nom_adelantos, and cash
' withdrawals become treasury expenses. The license checks gate almost every operation, and
' ObtenerPolitica supplies the single cash-policy row (id=1) that decides thresholds, periods and
' the bonus. Every loan is created through InsertarCargo, which writes the loan and its ALTA
' ledger entry. Every cancellation goes through CancelarSinDescuentos, which refuses once any PAGO
' or ABONO movement exists. Methods that receive cn and tx work inside the caller's transaction,
' while those that open their own connection commit by themselves and write to Bitacora after the
' commit.
Imports Npgsql

''' <summary>
''' El puente entre los módulos que conviven en la base: Nómina, Tesorería y Punto de venta.
''' <para>
''' Acá sólo viven las conversaciones que un módulo necesita con el otro:
'''  - punto → nómina: un faltante de caja se vuelve un descuento o un préstamo al empleado que la
'''    manejó, y la caja puede dar préstamos, adelantos y vales que se descuentan en nómina;
'''  - punto → tesorería: un retiro con destino se vuelve un egreso de tesorería.
''' </para>
''' </summary>
Public Module PuenteOperativoPos

    Public Const PermisoFaltantesCaja As String = "nomFaltantesCaja"

    ''' <summary>
    ''' Values stored in nom_prestamos.origen and nom_adelantos.origen. Several SQL strings below
    ''' repeat 'FALTANTE', 'CAJA' and 'MANUAL' as literals, so changing one of these constants does
    ''' not change those queries.
    ''' </summary>
    Public Const OrigenManual As String = "MANUAL"
    ''' <summary>
    ''' Besides marking the origin, 'CAJA' makes InsertarCargo set ajuste_pendiente, which puts the
    ''' loan on the PrestamosPorAjustar list.
    ''' </summary>
    Public Const OrigenCaja As String = "CAJA"
    Public Const OrigenFaltante As String = "FALTANTE"
    ''' <summary>
    ''' Only the accumulation query in CargarFaltanteACajera looks for this origin. The corte
    ''' cancellation, the reassignment, the removal and the FaltantesDeCaja listing filter on
    ''' 'FALTANTE' alone.
    ''' </summary>
    Public Const OrigenFaltanteRecepcion As String = "FALTANTE_RECEPCION"

#Region "---- ENLACE ENTRE MÓDULOS (licencia + transversal) ----"

    ''' <summary>
    ''' Result of CargarFaltanteACajera. Destino stays "NADA" and ReferenciaId stays 0 on each early
    ''' return that creates no loan (no shortage, incomplete link, user without employee). Monto is
    ''' set from the argument before any minimum is subtracted, so it always holds the full
    ''' shortage.
    ''' </summary>
    Public Class ResultadoFaltanteDTO
        Public Property Destino As String = "NADA"   ' NADA | PRESTAMO | DESCUENTO | SIN_DESCUENTO
        Public Property Motivo As String = ""
        Public Property Monto As Decimal
        Public Property ReferenciaId As Long
    End Class

    ''' <summary>
    ''' Each call asks Sesion again; nothing is cached here, so a license change is seen on the next
    ''' check.
    ''' </summary>
    Public Function HayNomina() As Boolean
        Return Sesion.ModuloLicenciado("NOMINA")
    End Function

    Public Function HayTesoreria() As Boolean
        Return Sesion.ModuloLicenciado("TESORERIA")
    End Function

    Public Function HayPuntoDeVenta() As Boolean
        Return Sesion.ModuloLicenciado("VENTAS")
    End Function

    ''' <summary>El circuito de enlace contempla los 3 módulos: punto de venta, tesorería y
    ''' control de personal.</summary>
    Public Function EnlaceCompleto() As Boolean
        ' AndAlso stops at the first missing module, so at most three license lookups are made.
        Return HayPuntoDeVenta() AndAlso HayTesoreria() AndAlso HayNomina()
    End Function

    ''' <summary>Lo que le falta al circuito para cargar al préstamo, en palabras de cada módulo.</summary>
    Public Function FaltaParaEnlazar() As String
        ' The list keeps a fixed order. Example: with only treasury missing the text is "RP
        ' (tesoreria)"; with point of sale and payroll missing it is "Punto de venta + Control de
        ' Personal (nomina)". With all three present the result is the empty string.
        Dim falta As New List(Of String)
        If Not HayPuntoDeVenta() Then falta.Add("Punto de venta")
        If Not HayTesoreria() Then falta.Add("RP (tesoreria)")
        If Not HayNomina() Then falta.Add("Control de Personal (nomina)")
        If falta.Count = 0 Then Return ""
        Return String.Join(" + ", falta)
    End Function

    ''' <summary>El empleado ligado a un usuario del sistema (0 si no tiene).</summary>
    Public Function EmpleadoDeUsuario(cn As NpgsqlConnection, usuarioId As Integer) As Integer
        ' COALESCE turns a null empleado_id into 0, and a user id with no row makes ExecuteScalar
        ' return Nothing, which also yields 0. Callers treat 0 as "not linked to an employee".
        Using cmd As New NpgsqlCommand("SELECT COALESCE(empleado_id,0) FROM sis_usuarios WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", usuarioId)
            Dim o = cmd.ExecuteScalar()
            Return If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
        End Using
    End Function

#End Region

#Region "---- POLÍTICA DE CAJA (umbrales del faltante que destraba) ----"

    ''' <summary>Periodicidades que la nómina tiene activas, en mayúsculas (nom_periodos).</summary>
    Public Function PeriodicidadesActivas(cn As NpgsqlConnection) As List(Of String)
        ' Any database error is swallowed and the list falls back to SEMANAL. The list therefore
        ' always has at least one element, which PeriodicidadVigente relies on when it reads
        ' activas(0).
        Dim lista As New List(Of String)
        Try
            Using cmd As New NpgsqlCommand("SELECT UPPER(descripcion) FROM nom_periodos WHERE activo ORDER BY id", cn)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        lista.Add(dr.GetString(0))
                    Loop
                End Using
            End Using
        Catch
        End Try
        If lista.Count = 0 Then lista.Add("SEMANAL")
        Return lista
    End Function

    ''' <summary>La periodicidad que sí puede usar la nómina para un préstamo nuevo: primero la
    ''' que se pidió, si está activa. Si no la trae o no corresponde, la que sugiere la
    ''' configuración de sucursal; si tampoco la hay, la primera que haya activa.</summary>
    Public Function PeriodicidadVigente(cn As NpgsqlConnection, pedida As String) As String
        Dim activas = PeriodicidadesActivas(cn)
        ' The request is trimmed and upper-cased before the lookup, so " quincenal " matches an
        ' active "QUINCENAL". Nothing, empty or inactive values fall through to the branch
        ' default.
        Dim pedida2 = (If(pedida, "")).Trim.ToUpperInvariant
        If pedida2 <> "" AndAlso activas.Contains(pedida2) Then Return pedida2
        Try
            ' Takes the default period of the branch configuration with the lowest sucursal_id
            ' whose period is still active. Errors are swallowed so the last fallback can still
            ' answer.
            Using cmd As New NpgsqlCommand(
                "SELECT UPPER(p.descripcion) FROM nom_sucursal_config c " &
                "JOIN nom_periodos p ON p.id=c.periodo_default_id WHERE p.activo ORDER BY c.sucursal_id LIMIT 1", cn)
                Dim po = cmd.ExecuteScalar()
                If po IsNot Nothing AndAlso po IsNot DBNull.Value Then Return po.ToString
            End Using
        Catch
        End Try
        ' Last resort: the first active period by nom_periodos.id, or SEMANAL if the list came
        ' from the fallback.
        Return activas(0)
    End Function

    ''' <summary>
    ''' Convenience overload that opens and closes its own connection, for callers outside any
    ''' transaction.
    ''' </summary>
    Public Function ObtenerPolitica() As PoliticaCajaDTO
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Return ObtenerPolitica(cn)
        End Using
    End Function

    ''' <summary>
    ''' Any exception is swallowed. In PostgreSQL a failed statement leaves an enclosing transaction
    ''' aborted, which is why the transactional callers wrap this call in a savepoint.
    ''' </summary>
    Public Function ObtenerPolitica(cn As NpgsqlConnection) As PoliticaCajaDTO
        Dim p As New PoliticaCajaDTO
        Try
            Using cmd As New NpgsqlCommand(
                "SELECT faltante_umbral_prestamo, prestamo_periodos, prestamo_periodicidad, " &
                "bono_tickets_dia, bono_monto, bono_lo_tumba_el_faltante, faltante_concepto_id, " &
                "faltante_minimo_descuento, faltante_solo_excedente, faltante_umbral_acumulado " &
                "FROM nom_politica_caja WHERE id=1", cn)
                Using dr = cmd.ExecuteReader
                    ' A missing row leaves every field at the DTO's own defaults. A NULL in any
                    ' column other than 6 makes its Get call throw into the Catch, so the fields
                    ' read before it keep their values and the rest stay at defaults.
                    If dr.Read Then
                        p.FaltanteUmbralPrestamo = dr.GetDecimal(0)
                        p.PrestamoPeriodos = dr.GetInt32(1)
                        p.PrestamoPeriodicidad = dr.GetString(2)
                        p.BonoTicketsDia = dr.GetInt32(3)
                        p.BonoMonto = dr.GetDecimal(4)
                        p.BonoLoTumbaElFaltante = dr.GetBoolean(5)
                        If Not dr.IsDBNull(6) Then p.FaltanteConceptoId = dr.GetInt32(6)
                        p.FaltanteMinimoDescuento = dr.GetDecimal(7)
                        p.FaltanteSoloExcedente = dr.GetBoolean(8)
                        p.FaltanteUmbralAcumulado = dr.GetBoolean(9)
                    End If
                End Using
            End Using
        Catch
            ' si la tabla o alguna columna aún no existen, se regresan los valores por defecto
        End Try
        ' las periodicidades que la nómina tiene activas viajan con la política, para que las
        ' pantallas no las adivinen fijas
        p.PeriodicidadesActivas = PeriodicidadesActivas(cn)
        ' Whatever periodicity is stored is replaced by one the payroll can use now, through the
        ' same fallback chain as PeriodicidadVigente. An inactive stored value therefore never
        ' reaches callers.
        p.PrestamoPeriodicidad = PeriodicidadVigente(cn, p.PrestamoPeriodicidad)
        Return p
    End Function

    ''' <summary>
    ''' Writes only row id=1, and the affected-row count is not checked. If the row does not exist
    ''' nothing is saved and no error is raised; AsegurarConceptos is what creates that row.
    ''' </summary>
    Public Sub GuardarPolitica(p As PoliticaCajaDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE nom_politica_caja SET " &
                "faltante_umbral_prestamo=@u, prestamo_periodos=@n, prestamo_periodicidad=@per, " &
                "bono_tickets_dia=@bt, bono_monto=@bm, bono_lo_tumba_el_faltante=@btf, " &
                "faltante_concepto_id=COALESCE(@fc, faltante_concepto_id), " &
                "faltante_minimo_descuento=@fmin, faltante_solo_excedente=@fexc, " &
                "faltante_umbral_acumulado=@facu, updated_at=CURRENT_TIMESTAMP WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@facu", p.FaltanteUmbralAcumulado)
                ' Clamped to zero or more, so the minimum can never be negative.
                cmd.Parameters.AddWithValue("@fmin", Math.Max(0D, p.FaltanteMinimoDescuento))
                cmd.Parameters.AddWithValue("@fexc", p.FaltanteSoloExcedente)
                cmd.Parameters.AddWithValue("@u", p.FaltanteUmbralPrestamo)
                ' Stored as at least 1. Example: 0 periods is saved as 1, which keeps later
                ' divisions by PrestamoPeriodos above zero for data saved through here.
                cmd.Parameters.AddWithValue("@n", Math.Max(1, p.PrestamoPeriodos))
                ' The periodicity is normalized to an active one before storing, the same way
                ' ObtenerPolitica normalizes it on read.
                cmd.Parameters.AddWithValue("@per", PeriodicidadVigente(cn, p.PrestamoPeriodicidad))
                ' Negative ticket targets become 0, which CalcularBonoCajera treats as "bonus
                ' off".
                cmd.Parameters.AddWithValue("@bt", Math.Max(0, p.BonoTicketsDia))
                cmd.Parameters.AddWithValue("@bm", p.BonoMonto)
                cmd.Parameters.AddWithValue("@btf", p.BonoLoTumbaElFaltante)
                ' A null or non-positive concept becomes NULL, and COALESCE in the UPDATE then
                ' keeps the stored concept. This method therefore cannot clear
                ' faltante_concepto_id.
                cmd.Parameters.Add(New NpgsqlParameter("@fc", NpgsqlTypes.NpgsqlDbType.Integer) With {
                    .Value = If(p.FaltanteConceptoId.HasValue AndAlso p.FaltanteConceptoId.Value > 0,
                    CType(p.FaltanteConceptoId.Value, Object), DBNull.Value)})
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "---- FALTANTES DE CAJA → PRÉSTAMO AL EMPLEADO ----"

    ''' <summary>Carga el faltante de un corte al empleado ligado al usuario que abrió la caja:
    ''' bajo el mínimo de la política queda sin descuento; hasta el umbral se descuenta en un
    ''' periodo; arriba del umbral (o si los faltantes acumulados lo alcanzan) se vuelve un
    ''' préstamo a plazos por ajustar en nómina.</summary>
    Public Function CargarFaltanteACajera(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaSesionId As Long, usuarioAperturaId As Integer, faltante As Decimal,
            Optional origen As String = "FALTANTE", Optional deDonde As String = Nothing) As ResultadoFaltanteDTO
        Dim r As New ResultadoFaltanteDTO With {.Monto = faltante}
        ' Default text for the observations when the caller gives no source; it embeds the session
        ' id.
        If String.IsNullOrEmpty(deDonde) Then deDonde = "corte de caja #" & cajaSesionId
        ' A session id of 0 or less becomes NULL in caja_sesion_id. Such shortages never match the
        ' per-session queries in FaltantesDeCaja, AsignarFaltante or CancelarFaltantesDeCorte.
        Dim sesionId As Long? = If(cajaSesionId <= 0, CType(Nothing, Long?), cajaSesionId)
        ' A zero or negative amount (an overage or an even cut) returns NADA without touching the
        ' database.
        If faltante <= 0D Then
            r.Motivo = "No hubo faltante."
            Return r
        End If
        ' Returns a reason instead of throwing, so the cash cut can still close. No loan row is
        ' created in this case.
        If Not EnlaceCompleto() Then
            r.Motivo = "El faltante queda registrado en el corte: para descontarlo hace falta " & FaltaParaEnlazar() & "."
            Return r
        End If
        Dim empleadoId = EmpleadoDeUsuario(cn, usuarioAperturaId)
        ' Without a linked employee there is nobody to charge, so again nothing is written.
        If empleadoId = 0 Then
            r.Motivo = "El usuario de la caja no esta ligado a un empleado (Sistema > Usuarios): el faltante queda registrado en el corte, sin descuento."
            Return r
        End If
        ' ObtenerPolitica calla sus errores: el punto de guardado deja la transacción usable
        If tx IsNot Nothing Then tx.Save("politica_caja")
        Dim p = ObtenerPolitica(cn)
        ' Rolling back to the savepoint clears any aborted state left by an error that
        ' ObtenerPolitica swallowed, while the values it already read stay in p. With tx Nothing
        ' there is no savepoint at all.
        If tx IsNot Nothing Then tx.Rollback("politica_caja")
        Dim minimo = Math.Max(0D, p.FaltanteMinimoDescuento)
        ' Worked example with a minimum of 50: if only the excess is charged, a shortage of 120
        ' charges 70. Without the excess rule, a shortage of 80 charges the full 80. A minimum of
        ' 0 leaves the amount untouched.
        Dim aDescontar = If(minimo > 0D AndAlso p.FaltanteSoloExcedente, Math.Round(faltante - minimo, 2), faltante)
        ' Both tests matter. faltante < minimo covers the plain rule (30 against 50). aDescontar
        ' <= 0 covers the excess rule when the shortage equals the minimum (50 - 50 = 0).
        If minimo > 0D AndAlso (faltante < minimo OrElse aDescontar <= 0D) Then
            ' queda ligado a la cajera, pero cancelado sin descuento
            r.ReferenciaId = InsertarCargo(cn, tx, empleadoId, faltante, faltante, 1, p.PrestamoPeriodicidad,
                "Faltante de caja (" & deDonde & ")", p.FaltanteConceptoId, origen, sesionId, Nothing)
            Dim motivoMinimo = "Bajo el minimo de " & FormatoPos.MonedaConSigno(minimo) & ": no se descuenta"
            CancelarSinDescuentos(cn, tx, CInt(r.ReferenciaId), motivoMinimo)
            r.Destino = "SIN_DESCUENTO"
            ' Reuses the motive in lower case with "bajo el minimo" rewritten, so the returned
            ' sentence reads "...ligado a la cajera; esta bajo el minimo de ...: no se descuenta."
            r.Motivo = "Faltante de " & FormatoPos.MonedaConSigno(faltante) & " ligado a la cajera; " &
                motivoMinimo.ToLowerInvariant().Replace("bajo el minimo", "esta bajo el minimo") & "."
            Return r
        End If
        Dim detalleMinimo = ""
        ' From here on, faltante holds the amount actually charged. detalleMinimo keeps a trace of
        ' the subtraction in the observations of whichever loan follows.
        If aDescontar <> faltante Then
            detalleMinimo = "; faltante " & FormatoPos.MonedaConSigno(faltante) & " menos el minimo " & FormatoPos.MonedaConSigno(minimo)
            faltante = aDescontar
        End If
        ' faltantes anteriores de la cajera que siguen sin ningún descuento
        Dim pendientes As New List(Of (Id As Integer, Saldo As Decimal, SesionId As Long))
        If p.FaltanteUmbralAcumulado Then
            ' Only untouched shortages are taken: active, saldo equal to monto_total, and no PAGO
            ' or ABONO movement. Ones already cancelled as SIN_DESCUENTO are excluded. FOR UPDATE
            ' locks them in tx so a concurrent cut cannot merge the same rows.
            Using cmd As New NpgsqlCommand(
                "SELECT p.id, p.saldo_pendiente, COALESCE(p.caja_sesion_id,0) FROM nom_prestamos p " &
                "WHERE p.empleado_id=@e AND p.origen IN ('FALTANTE','FALTANTE_RECEPCION') AND p.estado='ACTIVO' " &
                "AND p.saldo_pendiente = p.monto_total   AND NOT EXISTS (SELECT 1 FROM nom_prestamos_movimientos m " &
                "WHERE m.prestamo_id=p.id AND m.tipo IN ('PAGO','ABONO')) ORDER BY p.id FOR UPDATE", cn, tx)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        ' COALESCE gives 0 for shortages without a session, which later shows as
                        ' "#0" in the list of cuts.
                        pendientes.Add((dr.GetInt32(0), dr.GetDecimal(1), dr.GetInt64(2)))
                    Loop
                End Using
            End Using
        End If
        ' With accumulation off the list stays empty and acumulado equals the current shortage, so
        ' the branch below cannot fire.
        Dim acumulado = faltante + pendientes.Sum(Function(x) x.Saldo)
        ' Example with a threshold of 500: pending 200 and 150 plus a new 180 give 530, so one
        ' loan of 530 replaces all three. If the sum stays below 500, only the new shortage goes
        ' on through the single-shortage rules, and the pending ones stay as they are.
        If p.FaltanteUmbralAcumulado AndAlso p.FaltanteUmbralPrestamo > 0D AndAlso acumulado >= p.FaltanteUmbralPrestamo Then
            ' los faltantes juntos alcanzan el umbral: se vuelven un solo préstamo
            Dim cortes = String.Join(", ", pendientes.Select(Function(x) "#" & x.SesionId).Concat(
                {If(sesionId.HasValue, "#" & sesionId.Value, deDonde)}))
            ' Example: 530 over 4 periods gives 132.50 per period. The Math.Max keeps a stored 0
            ' from dividing by zero.
            Dim porPeriodo = Math.Round(acumulado / Math.Max(1, p.PrestamoPeriodos), 2)
            r.ReferenciaId = InsertarCargo(cn, tx, empleadoId, acumulado, porPeriodo, Math.Max(1, p.PrestamoPeriodos),
                p.PrestamoPeriodicidad,
                "Faltantes de caja juntados en prestamo (cortes " & cortes & detalleMinimo & "); nomina define periodo y descuento",
                p.FaltanteConceptoId, origen, sesionId, Nothing, True)
            ' Each merged shortage is cancelled with the note "Juntado en el prestamo #id
            ' (acumulado ...)". ReactivarJuntados finds these rows again by that exact prefix, so
            ' the wording must stay in step with its LIKE pattern.
            For Each pendiente As (Id As Integer, Saldo As Decimal, SesionId As Long) In pendientes
                CancelarSinDescuentos(cn, tx, pendiente.Id, "Juntado en el prestamo #" & r.ReferenciaId &
                    " (acumulado " & FormatoPos.MonedaConSigno(acumulado) & ")")
            Next
            r.Destino = "PRESTAMO"
            r.Motivo = "La cajera junto " & FormatoPos.MonedaConSigno(acumulado) & " en faltantes (umbral " &
                FormatoPos.MonedaConSigno(p.FaltanteUmbralPrestamo) & "): se volvio prestamo y paso a Nomina > Prestamos por ajustar."
            Return r
        End If
        ' Example with a threshold of 300: a shortage of 250 becomes one period of 250, not
        ' flagged for adjustment. A threshold of 0 sends every positive shortage to the
        ' installment branch.
        If faltante <= p.FaltanteUmbralPrestamo Then
            r.ReferenciaId = InsertarCargo(cn, tx, empleadoId, faltante, faltante, 1, p.PrestamoPeriodicidad,
                "Faltante de caja (" & deDonde & ", 1 periodo(s)" & detalleMinimo & ")",
                p.FaltanteConceptoId, origen, sesionId, Nothing)
            r.Destino = "DESCUENTO"
            r.Motivo = "Faltante descontado en el siguiente periodo."
        Else
            ' Rounded to cents, so the installments can differ from the total by cents. Example:
            ' 100 over 3 gives 33.33 per period.
            Dim porPeriodo = Math.Round(faltante / p.PrestamoPeriodos, 2)
            ' porAjustar is True, so installment loans land in PrestamosPorAjustar for payroll to
            ' confirm periods and amounts.
            r.ReferenciaId = InsertarCargo(cn, tx, empleadoId, faltante, porPeriodo, p.PrestamoPeriodos, p.PrestamoPeriodicidad,
                "Faltante de caja a plazos (" & deDonde & ", " & p.PrestamoPeriodos & " periodo(s)" & detalleMinimo & ")",
                p.FaltanteConceptoId, origen, sesionId, Nothing, True)
            r.Destino = "PRESTAMO"
            r.Motivo = "Faltante a " & p.PrestamoPeriodos & " periodos de " & porPeriodo.ToString("N2") & ", por ajustar en Nomina."
        End If
        Return r
    End Function

    ''' <summary>El periodo que la nómina maneja para el empleado manda sobre el respaldo: el
    ''' respaldo, solo si el empleado no tiene periodo propio.</summary>
    Friend Function PeriodicidadDelEmpleado(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            empleadoId As Integer, respaldo As String) As String
        ' The employee's own period wins only when it is active. Because InsertarCargo always
        ' calls this, the periodicity the callers pass is just a fallback, and that fallback is
        ' normalized through PeriodicidadVigente.
        Using cmd As New NpgsqlCommand(
            "SELECT UPPER(p.descripcion) FROM nom_empleados e " &
            "JOIN nom_periodos p ON p.id=e.periodo_id WHERE e.id=@e AND p.activo", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso o IsNot DBNull.Value Then Return o.ToString
        End Using
        Return PeriodicidadVigente(cn, respaldo)
    End Function

    ''' <summary>El cargo al empleado: un préstamo como cualquier otro, con el origen que lo trajo.
    ''' Los de origen caja (o los marcados por ajustar) quedan pendientes de revisión en nómina.</summary>
    Private Function InsertarCargo(cn As NpgsqlConnection, tx As NpgsqlTransaction, empleadoId As Integer,
            total As Decimal, porPeriodo As Decimal, periodos As Integer, periodicidad As String,
            observaciones As String, conceptoId As Integer?, origen As String,
            cajaSesionId As Long?, cajaMovimientoId As Long?, Optional porAjustar As Boolean = False) As Long
        ' Single entry point for creating loans. saldo_pendiente starts equal to monto_total,
        ' which is the same equality the accumulation query and ConvertirPrestamoEnAdelanto use to
        ' tell that nothing has been discounted yet. ajuste_pendiente is computed in SQL as origin
        ' CAJA or porAjustar. Returns the new id.
        Dim prestamoId As Long
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_prestamos (empleado_id, fecha_prestamo, monto_total, monto_descuento, " &
            "saldo_pendiente, periodicidad, estado, observaciones, concepto_id, origen, " &
            "caja_sesion_id, caja_movimiento_id, ajuste_pendiente) " &
            "VALUES (@e, CURRENT_DATE, @t, @d, @t, @per, 'ACTIVO', @obs, @c, @o, @s, @m, (@o = 'CAJA' OR @aj)) " &
            "RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@aj", porAjustar)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@t", total)
            cmd.Parameters.AddWithValue("@d", porPeriodo)
            cmd.Parameters.AddWithValue("@per", PeriodicidadDelEmpleado(cn, tx, empleadoId, periodicidad))
            ' Observations are cut to 255 characters, both here and in the ledger entry.
            cmd.Parameters.AddWithValue("@obs", Left(observaciones, 255))
            ' A concept id of 0 or less is stored as NULL instead of pointing at a missing
            ' concept.
            cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {
                .Value = If(conceptoId.HasValue AndAlso conceptoId.Value > 0, CType(conceptoId.Value, Object), DBNull.Value)})
            cmd.Parameters.AddWithValue("@o", origen)
            ' Nullable session and movement ids are typed explicitly as Bigint so a NULL value
            ' still carries a column type.
            cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlTypes.NpgsqlDbType.Bigint) With {
                .Value = If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlTypes.NpgsqlDbType.Bigint) With {
                .Value = If(cajaMovimientoId.HasValue, CType(cajaMovimientoId.Value, Object), DBNull.Value)})
            prestamoId = Convert.ToInt64(cmd.ExecuteScalar)
        End Using
        ' el alta queda registrada para trazar el préstamo desde su nacimiento
        Using kdx As New NpgsqlCommand(
            "INSERT INTO nom_prestamos_movimientos " &
            "(prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
            "VALUES (@id, CURRENT_DATE, 'ALTA', @t, @t, 'ALTA-' || @id, @obs)", cn, tx)
            kdx.Parameters.AddWithValue("@id", CInt(prestamoId))
            kdx.Parameters.AddWithValue("@t", total)
            kdx.Parameters.AddWithValue("@obs", Left(observaciones, 255))
            kdx.ExecuteNonQuery()
        End Using
        Return prestamoId
    End Function

    ''' <summary>Otorga el préstamo que le da la caja al empleado. Ocurre dentro de la transacción
    ''' del desembolso: si el desembolso se cancela, el préstamo sale con él.</summary>
    Public Function OtorgarPrestamoDesdeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaSesionId As Long, cajaMovimientoId As Long, empleadoId As Integer, importe As Decimal,
            descuentos As Integer, conceptoNominaId As Integer, conceptoGasto As String) As Long
        ' Unlike CargarFaltanteACajera, which returns a reason, this method throws when the link
        ' is incomplete, so the disbursement it belongs to cannot go on without a loan.
        If Not EnlaceCompleto() Then
            Throw New InvalidOperationException("Para dar un prestamo a un empleado desde la caja hace falta " &
                FaltaParaEnlazar() & ".")
        End If
        If empleadoId <= 0 Then
            Throw New InvalidOperationException("Elige al empleado al que se le presta: '" &
                conceptoGasto & "' se le descuenta en nomina.")
        End If
        ' Fewer than one installment is treated as one. Example: 1000 with 0 installments becomes
        ' a single 1000 discount, and with 3 installments 333.33 each.
        If descuentos < 1 Then descuentos = 1
        Dim nombre As String = Nothing
        ' Convert.ToString of a missing row gives an empty string, so an inactive or nonexistent
        ' employee ends in the exception below.
        Using cmd As New NpgsqlCommand("SELECT TRIM(nombre || ' ' || apellido) FROM nom_empleados " &
                                       "WHERE id=@e AND activo", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            nombre = Convert.ToString(cmd.ExecuteScalar)
        End Using
        If String.IsNullOrWhiteSpace(nombre) Then
            Throw New InvalidOperationException("El empleado no existe o esta dado de baja.")
        End If
        ' The policy is only needed for the fallback periodicity, and the savepoint guards the
        ' transaction against errors that ObtenerPolitica swallows.
        If tx IsNot Nothing Then tx.Save("politica_caja")
        Dim p = ObtenerPolitica(cn)
        If tx IsNot Nothing Then tx.Rollback("politica_caja")
        Dim porPeriodo = Math.Round(importe / descuentos, 2)
        ' OrigenCaja flags the loan for adjustment. Storing both the session and the movement ids
        ' is what lets ConvertirPrestamoEnAdelanto and CancelarPrestamoDeMovimiento find it later.
        Return InsertarCargo(cn, tx, empleadoId, importe, porPeriodo, descuentos, p.PrestamoPeriodicidad,
            conceptoGasto & " desde caja (turno #" & cajaSesionId & ", movimiento #" & cajaMovimientoId &
            ", " & descuentos & " descuento(s))", conceptoNominaId, OrigenCaja, cajaSesionId, cajaMovimientoId)
    End Function

    ''' <summary>Otorga el adelanto que le da la caja al empleado: un movimiento de adelanto como
    ''' cualquier otro (dentro de la transacción del desembolso). A diferencia del préstamo, el
    ''' adelanto se descuenta completo en la siguiente nómina abierta que lo abarque.</summary>
    Public Function OtorgarAdelantoDesdeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaSesionId As Long, cajaMovimientoId As Long, empleadoId As Integer, importe As Decimal,
            conceptoGasto As String) As Long
        ' Validation throws before any write, in the same order as for loans, plus a check that
        ' the amount is positive.
        If Not EnlaceCompleto() Then
            Throw New InvalidOperationException("Para dar un anticipo a un empleado desde la caja hace falta " &
                FaltaParaEnlazar() & ".")
        End If
        If empleadoId <= 0 Then
            Throw New InvalidOperationException("Elige al empleado al que se le anticipa: '" &
                conceptoGasto & "' se le descuenta en nomina.")
        End If
        If importe <= 0D Then
            Throw New InvalidOperationException("El anticipo tiene que ser mayor a cero.")
        End If
        ' el adelanto pertenece a una nómina: la sucursal del empleado dice cuál, y se trabaja con
        ' su periodicidad
        Dim sucursalId As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM nom_empleados WHERE id=@e AND activo", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Dim o = cmd.ExecuteScalar
            ' No row means the employee is missing or inactive. A row whose value is DBNull means
            ' the employee exists but has no branch, and the two cases get different messages.
            If o Is Nothing Then
                Throw New InvalidOperationException("El empleado no existe o esta dado de baja.")
            End If
            If IsDBNull(o) Then
                Throw New InvalidOperationException("El empleado no tiene sucursal asignada: sin ella no se sabe en que nomina descontarle el anticipo.")
            End If
            sucursalId = Convert.ToInt32(o)
        End Using
        ' The returned pair feeds both PeriodoQueContiene and SiguientePeriodo, so the periods
        ' follow the branch's own payroll configuration.
        Dim p = NominaPrenominaPos.ObtenerConfiguracionPeriodo(sucursalId)
        ' el periodo al que cae hoy que siga abierto: el anticipo se le descuenta en esa próxima nómina
        Dim periodo = NominaPrenominaPos.PeriodoQueContiene(Date.Today, p.Item1, p.Item2)
        Dim intentos = 0 ' en contra de los ciclos infinitos: a lo más 60 periodos adelante
        ' Moves one period forward while the current one is closed, for at most 60 steps. After 60
        ' steps the advance keeps whatever period was reached, even if it is still closed.
        Do While NominaMovimientosPos.PeriodoCerrado(cn, sucursalId, periodo.Item1, periodo.Item2) AndAlso intentos < 60
            periodo = NominaPrenominaPos.SiguientePeriodo(periodo.Item2, p.Item1, p.Item2)
            intentos += 1
        Loop
        Dim obs = Left(conceptoGasto & " desde caja (turno #" & cajaSesionId & ", movimiento #" &
                      cajaMovimientoId & ")", 255)
        Dim adelantoId As Long
        ' The advance starts as ACTIVO and not aplicado. CancelarPrestamoDeMovimiento and
        ' RegresarAdelantoAPorAsignar accept only advances in that state. The payroll window is
        ' stored with it.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_adelantos (empleado_id, sucursal_id, fecha, cantidad, observaciones, " &
            "estado, aplicado, fecha_nomina_inicio, fecha_nomina_fin, origen, caja_sesion_id, " &
            "caja_movimiento_id) " &
            "VALUES (@e,@s,CURRENT_DATE,@c,@obs,'ACTIVO',FALSE,@ni,@nf,'CAJA',@cs,@cm) " &
            "RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@c", importe)
            cmd.Parameters.AddWithValue("@obs", obs)
            cmd.Parameters.AddWithValue("@ni", periodo.Item1)
            cmd.Parameters.AddWithValue("@nf", periodo.Item2)
            cmd.Parameters.AddWithValue("@cs", cajaSesionId)
            cmd.Parameters.AddWithValue("@cm", cajaMovimientoId)
            adelantoId = Convert.ToInt64(cmd.ExecuteScalar)
        End Using
        ' el alta queda registrada para trazar el adelanto en su libro desde que nace
        Using kdx As New NpgsqlCommand(
            "INSERT INTO nom_adelantos_movimientos " &
            "(adelanto_id, fecha_movimiento, tipo, importe, referencia, observaciones) " &
            "VALUES (@id, CURRENT_DATE, 'ALTA', @c, 'ALTA-' || @id, @obs)", cn, tx)
            kdx.Parameters.AddWithValue("@id", CInt(adelantoId))
            kdx.Parameters.AddWithValue("@c", importe)
            kdx.Parameters.AddWithValue("@obs", Left("Se descontara en la nomina del " &
                periodo.Item1.ToString(FormatoPos.FormatoFecha) & " al " & periodo.Item2.ToString(FormatoPos.FormatoFecha), 255))
            kdx.ExecuteNonQuery()
        End Using
        Return adelantoId
    End Function

    ''' <summary>Lista los préstamos activos que la nómina aún no ha revisado, en las sucursales
    ''' de la sesión.</summary>
    Public Function PrestamosPorAjustar() As DataTable
        ' Lists loans with ajuste_pendiente still set, restricted to the session's branches by the
        ' fragment from Sesion, newest first. Both MarcarPrestamoAjustado and
        ' ConvertirPrestamoEnAdelanto remove a loan from this list.
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT p.id, p.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, e.numero_empleado, " &
                "       COALESCE(s.nombre,'') AS sucursal, p.fecha_prestamo, p.monto_total, p.monto_descuento, p.saldo_pendiente, p.periodicidad, " &
                "       p.periodo_id, COALESCE(per.descripcion,'') AS periodo, COALESCE(p.observaciones,'') AS observaciones " &
                "FROM nom_prestamos p " &
                "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                "LEFT JOIN nom_periodos per ON per.id = p.periodo_id " &
                "WHERE p.ajuste_pendiente AND p.estado='ACTIVO' " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                " ORDER BY p.fecha_prestamo DESC, p.id DESC", cn)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Convierte en adelanto un préstamo que la caja dio por error ("mal capturado").
    ''' El préstamo se cancela y nace el adelanto con el mismo monto y origen en la caja; si
    ''' alguna nómina ya le hubiera descontado algo, se detiene.</summary>
    Public Function ConvertirPrestamoEnAdelanto(prestamoId As Integer, usuarioId As Integer) As Long
        ' Runs in its own transaction. The loan's cancellation and the advance's creation either
        ' both commit or both roll back. If OtorgarAdelantoDesdeCaja throws (for example, an
        ' employee without a branch), Commit is never reached and disposing the transaction rolls
        ' the cancellation back.
        Dim adelantoId As Long
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                Dim empleadoId As Integer, total As Decimal, saldo As Decimal
                Dim cajaSesionId As Long, cajaMovimientoId As Long
                Using cmd As New NpgsqlCommand(
                    "SELECT empleado_id, monto_total, saldo_pendiente, origen, estado, " &
                    "COALESCE(caja_sesion_id,0), COALESCE(caja_movimiento_id,0) " &
                    "FROM nom_prestamos WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", prestamoId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then
                            Throw New InvalidOperationException("Ese prestamo no existe.")
                        End If
                        ' Checks in order: existence, ACTIVO state, then origin CAJA with both
                        ' session and movement ids, because the advance needs those ids.
                        If dr.GetString(4) <> "ACTIVO" Then
                            Throw New InvalidOperationException("Ese prestamo ya no esta activo: no se puede convertir.")
                        End If
                        If dr.GetString(3) <> OrigenCaja OrElse dr.GetInt64(5) = 0 OrElse dr.GetInt64(6) = 0 Then
                            Throw New InvalidOperationException("Solo se convierte en adelanto un prestamo que otorgo la caja.")
                        End If
                        empleadoId = dr.GetInt32(0)
                        total = dr.GetDecimal(1)
                        saldo = dr.GetDecimal(2)
                        cajaSesionId = dr.GetInt64(5)
                        cajaMovimientoId = dr.GetInt64(6)
                    End Using
                End Using
                ' Checked after the reader closes: any difference between balance and total means
                ' payroll already discounted something.
                If saldo <> total Then
                    Throw New InvalidOperationException("A ese prestamo ya se le desconto algo en nomina: no se puede convertir en adelanto.")
                End If
                ' The UPDATE also clears ajuste_pendiente so the loan leaves PrestamosPorAjustar,
                ' and it appends a marker to the observations.
                Using defComo As New NpgsqlCommand(
                    "UPDATE nom_prestamos SET estado='CANCELADO', saldo_pendiente=0, " &
                    "ajuste_pendiente=FALSE, ajustado_por=@u, ajustado_en=CURRENT_TIMESTAMP, " &
                    "observaciones=LEFT(COALESCE(observaciones,'') || ' | Mal capturado: era un adelanto', 255) " &
                    "WHERE id=@id", cn, tx)
                    defComo.Parameters.AddWithValue("@u", usuarioId)
                    defComo.Parameters.AddWithValue("@id", prestamoId)
                    defComo.ExecuteNonQuery()
                End Using
                ' Unlike CancelarSinDescuentos, this cancellation entry records the full total as
                ' importe. The loan keeps monto_total, which is what RegresarAdelantoAPorAsignar
                ' matches against the advance's amount.
                Using cancel As New NpgsqlCommand(
                    "INSERT INTO nom_prestamos_movimientos " &
                    "(prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
                    "VALUES (@id, CURRENT_DATE, 'CANCELACION', @t, 0, 'CANCELA-' || @id, 'Mal capturado: era un adelanto')", cn, tx)
                    cancel.Parameters.AddWithValue("@id", prestamoId)
                    cancel.Parameters.AddWithValue("@t", total)
                    cancel.ExecuteNonQuery()
                End Using
                adelantoId = OtorgarAdelantoDesdeCaja(cn, tx, cajaSesionId, cajaMovimientoId,
                    empleadoId, total, "Prestamo mal capturado (era adelanto)")
                tx.Commit()
            End Using
        End Using
        ' Logged after the commit. A failure here raises after the data is already saved.
        Bitacora.RegistrarBitacora("PRESTAMO_A_ADELANTO", "nom_prestamos", prestamoId,
            "Prestamo de caja convertido en el adelanto #" & adelantoId & ".")
        Return adelantoId
    End Function

    ''' <summary>Regresa a "por asignar" un adelanto de caja que se convirtió por error: el
    ''' adelanto pasa a 'CANCELADO' y el préstamo de caja del que nació vuelve a quedar activo y
    ''' por ajustar con su importe. Es el inverso de ConvertirPrestamoEnAdelanto.</summary>
    Public Function RegresarAdelantoAPorAsignar(adelantoId As Integer, usuarioId As Integer) As Long
        ' Inverse of ConvertirPrestamoEnAdelanto, in its own transaction. Both the advance and the
        ' loan are locked FOR UPDATE before anything changes.
        Dim prestamoId As Long
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                Dim cajaMovimientoId As Long, importe As Decimal
                Using cmd As New NpgsqlCommand(
                    "SELECT origen, estado, aplicado, COALESCE(caja_movimiento_id,0), cantidad " &
                    "FROM nom_adelantos WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", adelantoId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then
                            Throw New InvalidOperationException("Ese adelanto no existe.")
                        End If
                        ' Requires a cash origin with a movement id, and then a state that is
                        ' ACTIVO and not aplicado. Once payroll applied the advance it cannot be
                        ' undone here.
                        If dr.GetString(0) <> OrigenCaja OrElse dr.GetInt64(3) = 0 Then
                            Throw New InvalidOperationException("Solo se regresa a por asignar un adelanto que otorgo la caja.")
                        End If
                        If dr.GetString(1) <> "ACTIVO" OrElse dr.GetBoolean(2) Then
                            Throw New InvalidOperationException("Ese adelanto ya se descontó en una nómina o está cancelado: no se puede regresar.")
                        End If
                        cajaMovimientoId = dr.GetInt64(3)
                        importe = dr.GetDecimal(4)
                    End Using
                End Using
                ' el préstamo del que nació este adelanto; si nunca hubo préstamo, no hay nada que regresar
                Using kxt As New NpgsqlCommand(
                    "SELECT id FROM nom_prestamos WHERE caja_movimiento_id=@m AND origen='CAJA' " &
                    "AND estado='CANCELADO' AND monto_total=@t ORDER BY id DESC LIMIT 1 FOR UPDATE", cn, tx)
                    kxt.Parameters.AddWithValue("@m", cajaMovimientoId)
                    kxt.Parameters.AddWithValue("@t", importe)
                    Dim ido = kxt.ExecuteScalar()
                    If ido Is Nothing Then
                        Throw New InvalidOperationException("Ese anticipo nació como adelanto en la caja: no hay un préstamo al cual regresarlo.")
                    End If
                    prestamoId = Convert.ToInt64(ido)
                End Using
                ' The advance is cancelled with a note that names the revived loan, and its own
                ' CANCELACION ledger entry follows.
                Using cancelar As New NpgsqlCommand(
                    "UPDATE nom_adelantos SET estado='CANCELADO', " &
                    "observaciones=LEFT(COALESCE(observaciones,'') || ' | Regresado a por asignar (préstamo #' || @p || ')', 255), updated_at=now() WHERE id=@id", cn, tx)
                    cancelar.Parameters.AddWithValue("@p", prestamoId)
                    cancelar.Parameters.AddWithValue("@id", adelantoId)
                    cancelar.ExecuteNonQuery()
                End Using
                Using kdx As New NpgsqlCommand(
                    "INSERT INTO nom_adelantos_movimientos " &
                    "(adelanto_id, fecha_movimiento, tipo, importe, referencia, observaciones) " &
                    "VALUES (@id, CURRENT_DATE, 'CANCELACION', @t, 'CANCELA-' || @id, 'Regresado a por asignar')", cn, tx)
                    kdx.Parameters.AddWithValue("@id", adelantoId)
                    kdx.Parameters.AddWithValue("@t", importe)
                    kdx.ExecuteNonQuery()
                End Using
                ' el préstamo vuelve a quedar por ajustar con su monto completo; la fecha_prestamo se preserva
                Using retorna As New NpgsqlCommand(
                    "UPDATE nom_prestamos SET estado='ACTIVO', saldo_pendiente=monto_total, " &
                    "ajuste_pendiente=TRUE, ajustado_por=NULL, ajustado_en=NULL, " &
                    "observaciones=LEFT(COALESCE(observaciones,'') || ' | Regresado a por asignar', 255) WHERE id=@id", cn, tx)
                    retorna.Parameters.AddWithValue("@id", prestamoId)
                    retorna.ExecuteNonQuery()
                End Using
                ' REACTIVACION entry whose importe and saldo_despues equal the amount, with a
                ' reference back to the advance.
                Using kxm As New NpgsqlCommand(
                    "INSERT INTO nom_prestamos_movimientos " &
                    "(prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
                    "VALUES (@id, CURRENT_DATE, 'REACTIVACION', @t, @t, 'REACTIVA-' || @id, " &
                    "'Regresado a por asignar desde el adelanto #' || @a)", cn, tx)
                    kxm.Parameters.AddWithValue("@id", prestamoId)
                    kxm.Parameters.AddWithValue("@t", importe)
                    kxm.Parameters.AddWithValue("@a", adelantoId)
                    kxm.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' Logged after the commit, including the acting user's id in the text.
        Bitacora.RegistrarBitacora("ADELANTO_A_POR_ASIGNAR", "nom_adelantos", adelantoId,
            "Adelanto de caja regresado a por asignar: préstamo #" & prestamoId &
            " vuelve a estar por ajustar. Usuario " & usuarioId & ".")
        Return prestamoId
    End Function

    ''' <summary>Marca el préstamo como revisado: el ajuste pendiente se atendió (periodo y
    ''' descuento listos).</summary>
    Public Sub MarcarPrestamoAjustado(prestamoId As Integer, usuarioId As Integer)
        ' The WHERE clause requires ajuste_pendiente, so a second call, or an unknown id, affects
        ' no rows and throws the same error.
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_prestamos SET ajuste_pendiente=FALSE, ajustado_por=@u, " &
                "ajustado_en=CURRENT_TIMESTAMP WHERE id=@id AND ajuste_pendiente", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@id", prestamoId)
                If cmd.ExecuteNonQuery = 0 Then
                    Throw New InvalidOperationException("Ese prestamo no estaba pendiente de ajuste.")
                End If
            End Using
        End Using
        ' Logged only after the update succeeded and its connection closed.
        Bitacora.RegistrarBitacora("PRESTAMO_AJUSTADO", "nom_prestamos", prestamoId,
            "Nomina reviso el periodo y los descuentos del prestamo otorgado desde caja.")
    End Sub

    ''' <summary>Cancela las cuentas por cobrar que nacieron de un desembolso al cancelarse ese
    ''' movimiento de caja: si el anticipo ya se descontó de la nómina, o si al vale ya se le
    ''' descontó algo, la cancelación se detiene.</summary>
    Public Sub CancelarPrestamoDeMovimiento(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaMovimientoId As Long, motivo As String)
        ' Runs inside the caller's transaction. Unapplied active advances are cancelled first, and
        ' only then are applied ones checked. If that check throws, the caller must roll back, or
        ' the cancellations already made would be committed.
        Dim adelantosPorCancelar As New List(Of Integer)
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM nom_adelantos WHERE caja_movimiento_id=@m AND estado='ACTIVO' " &
            "AND NOT aplicado FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            Using dr = cmd.ExecuteReader
                Do While dr.Read
                    adelantosPorCancelar.Add(dr.GetInt32(0))
                Loop
            End Using
        End Using
        For Each adelantoId In adelantosPorCancelar
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_adelantos SET estado='CANCELADO', " &
                "observaciones=LEFT(COALESCE(observaciones,'') || ' | Cancelado con el movimiento de caja #' || @m || ': ' || @mot, 255), updated_at=now() WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
                cmd.Parameters.AddWithValue("@mot", motivo)
                cmd.Parameters.AddWithValue("@id", adelantoId)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FROM nom_adelantos WHERE caja_movimiento_id=@m AND (aplicado OR estado='APLICADO')", cn, tx)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            If Convert.ToInt64(cmd.ExecuteScalar) > 0 Then
                Throw New InvalidOperationException("Ese anticipo ya se descontó en una nómina: el retiro no se puede cancelar.")
            End If
        End Using
        ' los vales entregados con el retiro: si ya se les descontó algo, el retiro no se cancela;
        ' si no, vuelven a quedar por entregar
        Dim valesActivos As New List(Of Integer)
        ' Vouchers delivered with the withdrawal have origin MANUAL and delivery CAJA. Any PAGO or
        ' ABONO on one of them blocks the whole cancellation.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM nom_prestamos WHERE caja_movimiento_id=@m AND estado<>'CANCELADO' " &
            "AND entrega='CAJA' AND origen='MANUAL' FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            Using dr = cmd.ExecuteReader
                Do While dr.Read
                    valesActivos.Add(dr.GetInt32(0))
                Loop
            End Using
        End Using
        For Each valeId In valesActivos
            Dim pagado As Decimal
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(SUM(importe),0) FROM nom_prestamos_movimientos " &
                "WHERE prestamo_id=@p AND tipo IN ('PAGO','ABONO')", cn, tx)
                cmd.Parameters.AddWithValue("@p", valeId)
                pagado = Convert.ToDecimal(cmd.ExecuteScalar)
            End Using
            If pagado > 0 Then
                Throw New InvalidOperationException("Del vale #" & valeId & " ya se descontaron " &
                    FormatoPos.MonedaConSigno(pagado) & " en nomina: el retiro no se puede cancelar.")
            End If
            ' The voucher goes back to POR_ENTREGAR and is detached from the session and movement.
            ' This step must come before the general cancellation below, whose query filters by
            ' caja_movimiento_id; otherwise the voucher would be cancelled instead of returned.
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_prestamos SET estado='POR_ENTREGAR', caja_sesion_id=NULL, " &
                "caja_movimiento_id=NULL, updated_at=CURRENT_TIMESTAMP WHERE id=@p", cn, tx)
                cmd.Parameters.AddWithValue("@p", valeId)
                cmd.ExecuteNonQuery()
            End Using
            ' INSERT ... SELECT reads saldo_pendiente after the update, so the ENTREGA_CANCELADA
            ' entry records importe 0 and the unchanged balance. Its reference repeats the
            ' "CAJA-<movement>" used when the voucher was delivered.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
                "saldo_despues, referencia, observaciones) " &
                "SELECT id, CURRENT_DATE, 'ENTREGA_CANCELADA', 0, saldo_pendiente, 'CAJA-' || @m, @obs " &
                "FROM nom_prestamos WHERE id=@p", cn, tx)
                cmd.Parameters.AddWithValue("@p", valeId)
                cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
                cmd.Parameters.AddWithValue("@obs", Left("Se cancelo el retiro de caja #" & cajaMovimientoId &
                    ": vuelve a quedar por entregar. " & motivo, 255))
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim porCancelar As New List(Of Integer)
        ' Whatever is still tied to the movement (cash loans among them) is cancelled through
        ' CancelarSinDescuentos, which throws if anything was already discounted.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM nom_prestamos WHERE caja_movimiento_id=@m AND estado<>'CANCELADO' FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            Using dr = cmd.ExecuteReader
                Do While dr.Read
                    porCancelar.Add(dr.GetInt32(0))
                Loop
            End Using
        End Using
        For Each prestamoId In porCancelar
            CancelarSinDescuentos(cn, tx, prestamoId,
                "Cancelado con el movimiento de caja #" & cajaMovimientoId & ": " & motivo)
        Next
    End Sub

    ''' <summary>Cancela los faltantes que se cargaron a nómina desde un corte de caja, siempre
    ''' que aún no tengan descuentos. Regresa cuántos se cancelaron.</summary>
    Friend Function CancelarFaltantesDeCorte(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaSesionId As Long, motivo As String) As Integer
        ' Only origin FALTANTE is cancelled here. Each cancellation also revives the shortages its
        ' loan had merged. The return value is the number of loans selected, and each one was
        ' cancelled, since any failure throws.
        Dim porCancelar As New List(Of Integer)
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM nom_prestamos WHERE caja_sesion_id=@s AND origen=@o AND estado<>'CANCELADO' FOR UPDATE",
            cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.Parameters.AddWithValue("@o", OrigenFaltante)
            Using dr = cmd.ExecuteReader
                Do While dr.Read
                    porCancelar.Add(dr.GetInt32(0))
                Loop
            End Using
        End Using
        For Each prestamoId In porCancelar
            CancelarSinDescuentos(cn, tx, prestamoId, motivo)
            ReactivarJuntados(cn, tx, prestamoId)
        Next
        Return porCancelar.Count
    End Function

    ''' <summary>Cancela un préstamo al que la nómina aún no le ha descontado nada; si ya se le
    ''' descontó algo, se detiene. El motivo queda en el asiento de cancelación del préstamo.</summary>
    Private Sub CancelarSinDescuentos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            prestamoId As Integer, motivo As String)
        ' Does not check the loan's current state, so callers pass ids already filtered to
        ' non-cancelled loans or ones just created. The sum covers both PAGO and ABONO movements.
        Dim pagado As Decimal
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(importe),0) FROM nom_prestamos_movimientos " &
            "WHERE prestamo_id=@p AND tipo IN ('PAGO','ABONO')", cn, tx)
            cmd.Parameters.AddWithValue("@p", prestamoId)
            pagado = Convert.ToDecimal(cmd.ExecuteScalar)
        End Using
        If pagado > 0D Then
            Throw New InvalidOperationException("Ya se le descontaron " & FormatoPos.MonedaConSigno(pagado) &
                " en nomina de ese prestamo: no se puede cancelar. Lo que falta se ajusta desde " &
                "Nomina > Prestamos.")
        End If
        ' The balance drops to 0, but monto_total is kept, which ReactivarJuntados later uses to
        ' restore the full amount.
        Using cmd As New NpgsqlCommand(
            "UPDATE nom_prestamos SET estado='CANCELADO', saldo_pendiente=0, " &
            "updated_at=CURRENT_TIMESTAMP WHERE id=@p", cn, tx)
            cmd.Parameters.AddWithValue("@p", prestamoId)
            cmd.ExecuteNonQuery()
        End Using
        ' The cancellation entry has importe 0 and saldo 0. Its observation carries the motive
        ' that FaltantesDeCaja shows and that ReactivarJuntados searches by prefix.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_prestamos_movimientos " &
            "(prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
            "VALUES (@p, CURRENT_DATE, 'CANCELACION', 0, 0, 'CANC-' || @p, @obs)", cn, tx)
            cmd.Parameters.AddWithValue("@p", prestamoId)
            cmd.Parameters.AddWithValue("@obs", Left(motivo, 255))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Los faltantes de otros cortes que un préstamo cancelado había juntado vuelven a
    ''' quedar activos, con su monto completo.</summary>
    Private Sub ReactivarJuntados(cn As NpgsqlConnection, tx As NpgsqlTransaction, prestamoId As Integer)
        ' Finds cancelled loans whose CANCELACION note starts with "Juntado en el prestamo #<id>
        ' (". The "(" keeps #12 from matching #123. Each match gets back ACTIVE state with saldo
        ' equal to monto_total, plus a REACTIVACION entry, all in one statement through the CTE's
        ' RETURNING rows.
        Using cmd As New NpgsqlCommand(
            "WITH juntados AS (SELECT DISTINCT m.prestamo_id FROM nom_prestamos_movimientos m " &
            "JOIN nom_prestamos x ON x.id=m.prestamo_id WHERE m.tipo='CANCELACION' AND x.estado='CANCELADO' " &
            "AND m.observaciones LIKE 'Juntado en el prestamo #' || @p || ' (%'), " &
            "act AS (UPDATE nom_prestamos SET estado='ACTIVO', saldo_pendiente=monto_total, " &
            "updated_at=CURRENT_TIMESTAMP WHERE id IN (SELECT prestamo_id FROM juntados) RETURNING id, monto_total) " &
            "INSERT INTO nom_prestamos_movimientos " &
            "(prestamo_id, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
            "SELECT id, CURRENT_DATE, 'REACTIVACION', monto_total, monto_total, 'REACTIVA-' || id, " &
            "'Se cancelo el prestamo #' || @p || ' que lo juntaba' FROM act", cn, tx)
            cmd.Parameters.AddWithValue("@p", prestamoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lists closed sessions whose difference is negative, using the audited difference when
    ''' present, with the closing date inside the range. Each session carries at most one FALTANTE
    ''' loan: the lateral join prefers a non-cancelled loan, then the newest. At most 500 rows come
    ''' back, newest first, and soloSinAsignar filters in memory after that limit.
    ''' </summary>
    Public Function FaltantesDeCaja(desde As Date, hasta As Date, Optional soloSinAsignar As Boolean = False) As List(Of FaltanteCajaDTO)
        Dim lista As New List(Of FaltanteCajaDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT s.id, s.fecha_cierre, COALESCE(c.codigo || ' - ' || c.descripcion, 'Sesion #' || s.id), COALESCE(su.nombre,''), COALESCE(u.nombre,''),
       -COALESCE(s.diferencia_auditada, s.diferencia), p.id, p.empleado_id, COALESCE(TRIM(e.nombre || ' ' || e.apellido),''), p.concepto_id,
       COALESCE(nc.nombre,''), COALESCE(p.monto_total,0), COALESCE(p.monto_total - p.saldo_pendiente,0), COALESCE(p.saldo_pendiente,0),
       CASE WHEN COALESCE(p.monto_descuento,0) > 0 THEN CEIL(p.monto_total / p.monto_descuento)::int ELSE 0 END, COALESCE(p.estado,''),
       COALESCE((SELECT m.observaciones FROM nom_prestamos_movimientos m WHERE m.prestamo_id = p.id AND m.tipo = 'CANCELACION'
                  ORDER BY m.id DESC LIMIT 1),'')
  FROM ven_caja_sesiones s
  LEFT JOIN cat_cajas c ON c.id = s.caja_id
  LEFT JOIN sis_sucursales su ON su.id = s.sucursal_id
  LEFT JOIN sis_usuarios u ON u.id = s.usuario_apertura_id
  LEFT JOIN LATERAL (SELECT * FROM nom_prestamos x WHERE x.caja_sesion_id = s.id AND x.origen = 'FALTANTE'
                      ORDER BY (x.estado <> 'CANCELADO') DESC, x.id DESC LIMIT 1) p ON true
  LEFT JOIN nom_empleados e ON e.id = p.empleado_id
  LEFT JOIN nom_conceptos nc ON nc.id = p.concepto_id
 WHERE s.fecha_cierre IS NOT NULL AND COALESCE(s.diferencia_auditada, s.diferencia) < 0
   AND s.fecha_cierre::date BETWEEN @d AND @h
 ORDER BY s.fecha_cierre DESC
 LIMIT 500", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        Dim f As New FaltanteCajaDTO With {
                            .CajaSesionId = dr.GetInt64(0)
                        }
                        f.FechaCierre = If(dr.IsDBNull(1), CType(Nothing, Date?), dr.GetDateTime(1))
                        f.Caja = dr.GetString(2)
                        f.Sucursal = dr.GetString(3)
                        f.Cajero = dr.GetString(4)
                        f.Faltante = dr.GetDecimal(5)
                        f.PrestamoId = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6))
                        f.EmpleadoId = If(dr.IsDBNull(7), CType(Nothing, Integer?), dr.GetInt32(7))
                        f.Empleado = dr.GetString(8)
                        f.ConceptoId = If(dr.IsDBNull(9), CType(Nothing, Integer?), dr.GetInt32(9))
                        f.Concepto = dr.GetString(10)
                        f.Cargado = dr.GetDecimal(11)
                        f.Descontado = dr.GetDecimal(12)
                        f.Saldo = dr.GetDecimal(13)
                        f.Periodos = dr.GetInt32(14)
                        Dim estadoPrestamo = dr.GetString(15)
                        ' Status comes from the chosen loan: none gives SIN_ASIGNAR. A cancelled
                        ' loan gives SIN_DESCUENTO with its latest cancellation note and zeroed
                        ' amounts; this also covers shortages merged into another cut's loan.
                        ' Otherwise it is LIQUIDADO, DESCONTANDO once something was discounted, or
                        ' ASIGNADO.
                        If Not f.PrestamoId.HasValue Then
                            f.Estado = "SIN_ASIGNAR"
                        ElseIf estadoPrestamo = "CANCELADO" Then
                            f.Estado = "SIN_DESCUENTO"
                            f.Motivo = dr.GetString(16)
                            f.Cargado = 0D
                            f.Descontado = 0D
                            f.Saldo = 0D
                            f.Periodos = 0
                        Else
                            f.Estado = If(estadoPrestamo = "LIQUIDADO", "LIQUIDADO",
                                If(f.Descontado > 0D, "DESCONTANDO", "ASIGNADO"))
                        End If
                        If Not soloSinAsignar OrElse f.Estado = "SIN_ASIGNAR" Then lista.Add(f)
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Needs only the payroll license, not the full link. The session row is locked FOR UPDATE so
    ''' two assignments of the same cut run one after the other. The whole shortage is charged, with
    ''' no minimum subtracted.
    ''' </summary>
    Public Function AsignarFaltante(req As AsignarFaltanteRequestDTO, usuarioId As Integer) As Long
        If req Is Nothing OrElse req.CajaSesionId <= 0 Then
            Throw New InvalidOperationException("Falta el corte de caja.")
        End If
        If Not HayNomina() Then
            Throw New InvalidOperationException("Para descontar un faltante hace falta Control de Personal (nomina).")
        End If
        If req.EmpleadoId <= 0 Then
            Throw New InvalidOperationException("Elige al empleado al que se le descuenta el faltante.")
        End If
        Dim prestamoId As Long
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                ' la sesión de caja dicta el faltante: lo que se reasigna y el candado del corte
                Dim faltante As Decimal
                Using cmd As New NpgsqlCommand(
                    "SELECT -COALESCE(diferencia_auditada, diferencia), fecha_cierre IS NOT NULL " &
                    "FROM ven_caja_sesiones WHERE id=@s FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@s", req.CajaSesionId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then
                            Throw New InvalidOperationException("El corte de caja #" & req.CajaSesionId & " no existe.")
                        End If
                        If Not dr.GetBoolean(1) Then
                            Throw New InvalidOperationException("El turno #" & req.CajaSesionId & " sigue abierto: el faltante se sabe al cerrarlo.")
                        End If
                        ' The negated difference, with the audited value preferred. A NULL
                        ' difference counts as 0 and is rejected just below.
                        faltante = If(dr.IsDBNull(0), 0D, dr.GetDecimal(0))
                    End Using
                End Using
                If faltante <= 0D Then
                    Throw New InvalidOperationException("Ese corte no tiene faltante.")
                End If
                ' el nombre del empleado queda en la bitácora
                Dim nombreEmpleado As String = Nothing
                Using cmd As New NpgsqlCommand("SELECT TRIM(nombre || ' ' || apellido)" &
                                               " FROM nom_empleados WHERE id=@e AND activo", cn, tx)
                    cmd.Parameters.AddWithValue("@e", req.EmpleadoId)
                    nombreEmpleado = Convert.ToString(cmd.ExecuteScalar)
                End Using
                If String.IsNullOrWhiteSpace(nombreEmpleado) Then
                    Throw New InvalidOperationException("El empleado no existe o esta dado de baja.")
                End If
                ' si el faltante ya estaba cargado a otro, se regresa (el nuevo prestamo lo carga todo)
                Dim previos As New List(Of Integer)
                ' Any live FALTANTE loan on the cut is cancelled first, and the merges it held are
                ' reactivated. If one was already discounted, CancelarSinDescuentos throws and the
                ' whole reassignment rolls back.
                Using cmd As New NpgsqlCommand(
                    "SELECT id FROM nom_prestamos WHERE caja_sesion_id=@s AND origen='FALTANTE' " &
                    "AND estado<>'CANCELADO' FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@s", req.CajaSesionId)
                    Using dr = cmd.ExecuteReader
                        Do While dr.Read
                            previos.Add(dr.GetInt32(0))
                        Loop
                    End Using
                End Using
                For Each previoId In previos
                    CancelarSinDescuentos(cn, tx, previoId,
                        "Reasignado: " & If(String.IsNullOrWhiteSpace(req.Motivo), "sin motivo", req.Motivo))
                    ReactivarJuntados(cn, tx, previoId)
                Next
                ' periodos y concepto: los pedidos, o los que sugiere la política
                ' (sin periodos pedidos, arriba del umbral van los de la política; si no, 1)
                tx.Save("politica_caja")
                Dim p = ObtenerPolitica(cn)
                tx.Rollback("politica_caja")
                Dim periodos As Integer
                ' Example with a threshold of 300 and a policy of 4 periods: with no periods
                ' requested, a shortage of 450 gets 4 and one of 200 gets 1; a request of 6 gets
                ' 6. Zero or negative requests count as no request.
                If Not req.Periodos.HasValue OrElse req.Periodos.Value <= 0 Then
                    periodos = If(faltante > p.FaltanteUmbralPrestamo, Math.Max(1, p.PrestamoPeriodos), 1)
                Else
                    periodos = req.Periodos.Value
                End If
                ' The requested concept wins only if positive; otherwise the policy's shortage
                ' concept is used.
                Dim conceptoId = If(req.ConceptoId.HasValue AndAlso req.ConceptoId.Value > 0,
                    req.ConceptoId, p.FaltanteConceptoId)
                ' Origin FALTANTE without porAjustar, so the loan is not flagged for review.
                ' Periods is always at least 1 here, which keeps the division defined.
                prestamoId = InsertarCargo(cn, tx, req.EmpleadoId, faltante,
                    Math.Round(faltante / periodos, 2), periodos, p.PrestamoPeriodicidad,
                    "Faltante de caja (corte de caja #" & req.CajaSesionId & ", " & periodos & " periodo(s))" &
                    If(String.IsNullOrWhiteSpace(req.Motivo), "", ". " & req.Motivo.Trim()),
                    conceptoId, OrigenFaltante, req.CajaSesionId, Nothing)
                tx.Commit()
                ' Logged after the commit, with the employee's name read earlier and a
                ' "(reasignado)" mark when previous loans were cancelled.
                Bitacora.RegistrarBitacora("FALTANTE_ASIGNADO", "nom_prestamos", prestamoId,
                    "Faltante del corte #" & req.CajaSesionId & " de " & FormatoPos.MonedaConSigno(faltante) &
                    " a " & nombreEmpleado & " en " & periodos & " periodo(s)" &
                    If(previos.Count > 0, " (reasignado)", ""))
            End Using
        End Using
        Return prestamoId
    End Function

    ''' <summary>
    ''' A motive is required because it becomes the cancellation note ("Sin descuento: ...") that
    ''' FaltantesDeCaja shows for the cut.
    ''' </summary>
    Public Sub QuitarFaltante(cajaSesionId As Long, motivo As String, usuarioId As Integer)
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Escribe por que no se le descuenta a nadie.")
        End If
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                Dim previos As New List(Of Integer)
                Using cmd As New NpgsqlCommand(
                    "SELECT id FROM nom_prestamos WHERE caja_sesion_id=@s AND origen='FALTANTE' " &
                    "AND estado<>'CANCELADO' FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@s", cajaSesionId)
                    Using dr = cmd.ExecuteReader
                        Do While dr.Read
                            previos.Add(dr.GetInt32(0))
                        Loop
                    End Using
                End Using
                ' Throws when the cut has no live FALTANTE loan, so removing twice fails instead
                ' of writing a second log entry.
                If previos.Count = 0 Then
                    Throw New InvalidOperationException("Ese faltante no esta cargado a nadie.")
                End If
                For Each prestamoId In previos
                    CancelarSinDescuentos(cn, tx, prestamoId, "Sin descuento: " & motivo.Trim())
                    ReactivarJuntados(cn, tx, prestamoId)
                Next
                tx.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("FALTANTE_SIN_DESCUENTO", "ven_caja_sesiones", cajaSesionId, motivo.Trim())
    End Sub

    ''' <summary>
    ''' Prefers the expense concept coded PRESTEMP, then the lowest id among active expense concepts
    ''' linked to payroll. Returns that payroll concept id, or Nothing if none is linked.
    ''' </summary>
    Public Function ConceptoPrestamoDeFabrica(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer?
        ' usa primero el concepto de gasto PRESTEMP; si no, el primero activo ligado a un concepto de nómina
        Using cmd As New NpgsqlCommand(
            "SELECT nom_concepto_id FROM cat_conceptos_gasto WHERE nom_concepto_id IS NOT NULL" &
            " AND activo ORDER BY (codigo='PRESTEMP') DESC, id LIMIT 1", cn, tx)
            Dim o = cmd.ExecuteScalar
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            Return Convert.ToInt32(o)
        End Using
    End Function

    ''' <summary>Los vales de préstamo que quedaron por entregar en la caja de la sucursal.</summary>
    Public Function ValesPorEntregar(sucursalId As Integer) As List(Of ValePrestamoDTO)
        ' Returns an empty list without touching the database when the link is incomplete.
        Dim lista As New List(Of ValePrestamoDTO)
        If Not EnlaceCompleto() Then Return lista
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT p.id, p.empleado_id, TRIM(e.nombre || ' ' || e.apellido), p.monto_total, p.monto_descuento,
       CASE WHEN p.monto_descuento > 0 THEN CEIL(p.monto_total / p.monto_descuento)::int ELSE 1 END, p.fecha_prestamo,
       COALESCE(u.nombre,''), COALESCE(p.observaciones,'')
  FROM nom_prestamos p
  INNER JOIN nom_empleados e ON e.id = p.empleado_id
  LEFT JOIN sis_usuarios u ON u.id = p.capturado_por
 WHERE p.estado = 'POR_ENTREGAR' AND p.sucursal_entrega_id = @s
 ORDER BY p.fecha_prestamo, p.id", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        lista.Add(New ValePrestamoDTO With {
                            .Id = dr.GetInt32(0), .EmpleadoId = dr.GetInt32(1), .Empleado = dr.GetString(2),
                            .Monto = dr.GetDecimal(3), .PorPeriodo = dr.GetDecimal(4),
                            .Descuentos = dr.GetInt32(5), .Fecha = dr.GetDateTime(6),
                            .Capturo = dr.GetString(7), .Observaciones = dr.GetString(8)})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Entrega en caja un vale por entregar: se paga completo en la sucursal del vale y
    ''' el préstamo se activa con su ciclo de descuentos en nómina.</summary>
    Public Sub EntregarVale(cn As NpgsqlConnection, tx As NpgsqlTransaction, valeId As Integer,
            cajaSesionId As Long, cajaMovimientoId As Long, importe As Decimal)
        ' Runs inside the caller's disbursement transaction and locks the voucher FOR UPDATE, so
        ' two tills cannot pay the same voucher.
        Dim total As Decimal, sucursalVale As Integer, estadoVale As String
        Using cmd As New NpgsqlCommand(
            "SELECT monto_total, COALESCE(sucursal_entrega_id,0), estado FROM nom_prestamos " &
            "WHERE id=@v FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@v", valeId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then
                    Throw New InvalidOperationException("El vale #" & valeId & " no existe.")
                End If
                total = dr.GetDecimal(0)
                sucursalVale = dr.GetInt32(1)
                estadoVale = dr.GetString(2)
            End Using
        End Using
        ' Only POR_ENTREGAR vouchers can be paid. The message covers both a voucher already paid
        ' and a cancelled one.
        If estadoVale <> "POR_ENTREGAR" Then
            Throw New InvalidOperationException("El vale #" & valeId &
                " ya no esta por entregar (" & estadoVale & "): alguien mas ya lo pago o se cancelo.")
        End If
        ' The amount must match exactly; partial payment is refused.
        If total <> importe Then
            Throw New InvalidOperationException("El vale #" & valeId & " es por " &
                FormatoPos.MonedaConSigno(total) & ": se paga completo.")
        End If
        Dim sucursalCaja As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@s", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            ' Convert.ToInt32 of a missing session gives 0, while a missing delivery branch was
            ' already turned into 0 by COALESCE.
            sucursalCaja = Convert.ToInt32(cmd.ExecuteScalar)
        End Using
        If sucursalVale <> sucursalCaja Then
            Throw New InvalidOperationException("El vale #" & valeId & " se paga en la caja de otra sucursal.")
        End If
        ' Activation resets fecha_prestamo to today and links the session and movement. Those
        ' links are what CancelarPrestamoDeMovimiento uses to return the voucher if the withdrawal
        ' is cancelled.
        Using cmd As New NpgsqlCommand("UPDATE nom_prestamos SET estado='ACTIVO', fecha_prestamo=CURRENT_DATE, " &
            "caja_sesion_id=@s, caja_movimiento_id=@m, updated_at=CURRENT_TIMESTAMP WHERE id=@v", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            cmd.Parameters.AddWithValue("@v", valeId)
            cmd.ExecuteNonQuery()
        End Using
        ' ENTREGA entry with importe and balance equal to the total, referenced as
        ' "CAJA-<movement>" like its later ENTREGA_CANCELADA counterpart.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_prestamos_movimientos (prestamo_id, fecha_movimiento, tipo, importe, " &
            "saldo_despues, referencia, observaciones) VALUES (@v, CURRENT_DATE, 'ENTREGA', @i, @i, " &
            "'CAJA-' || @m, @obs)", cn, tx)
            cmd.Parameters.AddWithValue("@v", valeId)
            cmd.Parameters.AddWithValue("@i", total)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            cmd.Parameters.AddWithValue("@obs", "Entregado en caja (turno #" & cajaSesionId &
                ", movimiento #" & cajaMovimientoId & ")")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Conceptos de nómina que se le pueden descontar a un empleado (las deducciones
    ''' activas).</summary>
    Public Function ConceptosDeDescuento() As List(Of ConceptoDescuentoDTO)
        ' Active DEDUCCION concepts by name. A NULL tipo_aplicacion comes back as an empty string.
        Dim lista As New List(Of ConceptoDescuentoDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT id, nombre, COALESCE(tipo_aplicacion,'') FROM nom_conceptos " &
                "WHERE tipo='DEDUCCION' AND activo ORDER BY nombre", cn)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        lista.Add(New ConceptoDescuentoDTO With {
                            .Id = dr.GetInt32(0), .Nombre = dr.GetString(1), .TipoAplicacion = dr.GetString(2)})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Empleados activos para elegir al darle un préstamo desde la caja: nombre, número
    ''' y sucursal, buscables por nombre o número.</summary>
    Public Function EmpleadosParaCaja(filtro As String) As List(Of EmpleadoCajaDTO)
        Dim lista As New List(Of EmpleadoCajaDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' An empty filter returns the first 100 active employees by name. Otherwise the filter
            ' is matched case-insensitively as a substring of "nombre apellido numero", so "perez
            ' 12" finds "Juan Perez 123". % and _ typed by the user act as LIKE wildcards.
            Using cmd As New NpgsqlCommand("
SELECT e.id, COALESCE(e.numero_empleado::text,''), TRIM(e.nombre || ' ' || e.apellido), COALESCE(s.nombre,'')
  FROM nom_empleados e LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id
 WHERE e.activo AND (@f = '' OR (e.nombre || ' ' || e.apellido || ' ' || COALESCE(e.numero_empleado::text,'')) ILIKE '%' || @f || '%')
 ORDER BY e.nombre, e.apellido
 LIMIT 100", cn)
                cmd.Parameters.AddWithValue("@f", (If(filtro, "")).Trim)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        lista.Add(New EmpleadoCajaDTO With {
                            .Id = dr.GetInt32(0), .Numero = dr.GetString(1),
                            .Nombre = dr.GetString(2), .Sucursal = dr.GetString(3)})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Crea, si no existen, los 2 conceptos de nómina del puente (faltante de caja y
    ''' préstamo a empleado) y los liga a la política de caja y a los conceptos de gasto.</summary>
    Public Sub AsegurarConceptos(cn As NpgsqlConnection)
        ' Idempotent setup: both payroll concepts are found by name or created. The policy row
        ' id=1 is created if missing, and its shortage concept is set only while still NULL, so a
        ' chosen concept is never overwritten.
        Dim faltanteId = AsegurarConceptoNomina(cn, "Faltante de caja",
            "Faltante del corte de caja, descontado en nomina")
        Dim prestamoId = AsegurarConceptoNomina(cn, "Prestamo a empleado",
            "Prestamo en efectivo dado desde la caja del punto de venta")
        ' Two statements sent in one command: the INSERT guarantees the row that the UPDATE, and
        ' GuardarPolitica later, need.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_politica_caja (id) VALUES (1) ON CONFLICT (id) DO NOTHING;" &
            "UPDATE nom_politica_caja SET faltante_concepto_id=@f " &
            "WHERE id=1 AND faltante_concepto_id IS NULL", cn)
            cmd.Parameters.AddWithValue("@f", faltanteId)
            cmd.ExecuteNonQuery()
        End Using
        ' si ya existe algún concepto de gasto ligado a nómina, este no se crea
        Using cmd As New NpgsqlCommand(
            "INSERT INTO cat_conceptos_gasto (codigo, nombre, nom_concepto_id, activo) " &
            "SELECT 'PRESTEMP', 'Prestamo a empleado', @p, true " &
            " WHERE NOT EXISTS (SELECT 1 FROM cat_conceptos_gasto WHERE nom_concepto_id IS NOT NULL OR codigo='PRESTEMP')", cn)
            cmd.Parameters.AddWithValue("@p", prestamoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Busca el concepto de nómina por nombre o lo crea como deducción de préstamo a
    ''' monto fijo.</summary>
    Private Function AsegurarConceptoNomina(cn As NpgsqlConnection, nombre As String, descripcion As String) As Integer
        ' Matches the name case-insensitively and takes the lowest id, so an existing concept with
        ' different capitalization is reused.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM nom_conceptos WHERE LOWER(nombre)=LOWER(@n) ORDER BY id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@n", nombre)
            Dim o = cmd.ExecuteScalar
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then Return Convert.ToInt32(o)
        End Using
        ' Created as a fixed-amount loan deduction, neither editable in pre-payroll nor removable.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_conceptos (nombre, descripcion, tipo, tipo_valor, tipo_aplicacion, " &
            "tipo_calculo, editable_prenomina, removible, activo) " &
            "VALUES (@n, @d, 'DEDUCCION', 'MONTO', 'PRESTAMO', 'MONTO_FIJO', false, false, true) " &
            "RETURNING id", cn)
            cmd.Parameters.AddWithValue("@n", nombre)
            cmd.Parameters.AddWithValue("@d", descripcion)
            Return Convert.ToInt32(cmd.ExecuteScalar)
        End Using
    End Function

#End Region

#Region "---- BONO EXCLUSIVO PARA CAJERAS (nómina lo jala) ----"

    ''' <summary>
    ''' Result of CalcularBonoCajera: Monto is DiasConBono times the policy's bonus, and Motivo
    ''' explains a zero result.
    ''' </summary>
    Public Class BonoCajeraDTO
        Public Property EmpleadoId As Integer
        Public Property DiasConBono As Integer
        Public Property Monto As Decimal
        Public Property Motivo As String = ""
    End Class

    ''' <summary>Cuántos días del periodo la cajera alcanzó los tickets por día de la política;
    ''' cada uno paga el monto del bono. Si la política lo indica, un faltante en el periodo
    ''' tumba el bono.</summary>
    Public Function CalcularBonoCajera(cn As NpgsqlConnection, empleadoId As Integer,
                                       desde As Date, hasta As Date) As BonoCajeraDTO
        ' Each early return leaves DiasConBono and Monto at 0 with a reason. The policy is read on
        ' cn with no savepoint, so a swallowed error inside a caller's transaction is not isolated
        ' here.
        Dim r As New BonoCajeraDTO With {.EmpleadoId = empleadoId}
        If Not EnlaceCompleto() Then
            r.Motivo = "Sin el circuito completo (" & FaltaParaEnlazar() & ") no hay tickets que contar."
            Return r
        End If
        Dim p = ObtenerPolitica(cn)
        If p.BonoTicketsDia <= 0 OrElse p.BonoMonto <= 0D Then
            r.Motivo = "El bono esta en cero en la politica de caja."
            Return r
        End If
        If p.BonoLoTumbaElFaltante Then
            ' The audited difference wins when present. Any session with a
            ' negative difference in the range, inclusive, voids the whole bonus.
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*) FROM ven_caja_sesiones s JOIN sis_usuarios u ON u.id = s.usuario_apertura_id " &
                "WHERE u.empleado_id=@e AND s.fecha_cierre::date BETWEEN @d AND @h AND COALESCE(s.diferencia_auditada, s.diferencia, 0) < 0", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                If Convert.ToInt32(cmd.ExecuteScalar) > 0 Then
                    r.Motivo = "Hubo faltante de caja en el periodo: el bono no aplica."
                    Return r
                End If
            End Using
        End If
        ' Groups every document row of the employee's sessions by creation date, with no filter on
        ' type or status, and counts the days that reach the target. Example: a target of 50 and
        ' days with 55, 48 and 60 tickets give 2 days.
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FROM (" &
            "  SELECT d.created_at::date dia, COUNT(*) tickets   " &
            "  FROM ven_documentos d   " &
            "  JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id  " &
            "  JOIN sis_usuarios u ON u.id = s.usuario_apertura_id  " &
            "  WHERE u.empleado_id=@e AND d.created_at::date BETWEEN @d AND @h  " &
            "  GROUP BY d.created_at::date HAVING COUNT(*) >= @meta) dias_buenos", cn)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@h", hasta)
            cmd.Parameters.AddWithValue("@meta", p.BonoTicketsDia)
            r.DiasConBono = Convert.ToInt32(cmd.ExecuteScalar)
        End Using
        ' Example: 2 days at a bonus of 30 give 60.
        r.Monto = r.DiasConBono * p.BonoMonto
        r.Motivo = If(r.DiasConBono = 0,
            "Ningun dia alcanzo los " & p.BonoTicketsDia & " tickets.",
            r.DiasConBono & " dia(s) con " & p.BonoTicketsDia & "+ tickets x " & p.BonoMonto.ToString("N2") & ".")
        Return r
    End Function

#End Region

#Region "---- SALIDA DE EFECTIVO → EGRESO DE TESORERÍA ----"

    ''' <summary>Un retiro con destino se vuelve un egreso de tesorería (tipo NOMINA), si el
    ''' módulo de tesorería está licenciado.</summary>
    Public Function RegistrarSalidaTesoreria(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            importe As Decimal, concepto As String, usuarioId As Integer,
            Optional repositorioId As Integer? = Nothing) As Boolean
        ' Returns False, with nothing written, for a zero or negative amount or without the
        ' treasury license.
        If importe <= 0D OrElse Not HayTesoreria() Then Return False
        ' The insert runs as a delegate handed to CompatibilidadPg.IntentarSinRomperTransaccion
        ' together with tx and the label "tesoreriaNomina", and its Boolean result is returned to
        ' the caller.
        Return CompatibilidadPg.IntentarSinRomperTransaccion(tx, "tesoreriaNomina",
            Sub()
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO tes_movimientos_tesoreria " &
                    "(tipo_movimiento, naturaleza, repositorio_id, importe, concepto, usuario_id) " &
                    "VALUES ('NOMINA', 'EGRESO', @rep, @imp, @con, @usr)", cn)
                    ' The command is built without tx, so the transaction is attached explicitly
                    ' before running. The missing repository goes in as NULL.
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@rep", If(repositorioId.HasValue, CType(repositorioId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@imp", importe)
                    cmd.Parameters.AddWithValue("@con", concepto)
                    cmd.Parameters.AddWithValue("@usr", usuarioId)
                    cmd.ExecuteNonQuery()
                End Using
            End Sub)
    End Function

#End Region

End Module
