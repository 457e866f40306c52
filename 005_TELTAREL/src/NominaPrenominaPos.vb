' Computes a payroll pre-run (prenómina) for one period and branch. Period ranges come from the
' branch's configured period type and week start, and no range is recalculated once it falls at or
' before a closed run; otherwise one result is built per employee from attendance, assigned or
' captured concepts, loans and advances. Public entry points open their own connection and hand it
' to private overloads that also take an optional transaction, so a whole calculation runs on one
' connection. For each employee, the amount available is base pay plus bonuses plus travel minus
' absence discounts. Deductions, advances and loans are then capped against that amount by
' RepartirDescuentos, and each amount is adjusted with the employee branch's rounding settings.
Imports Npgsql

Partial Public Module NominaPrenominaPos

    'Filtro compartido del selector de tipo de período cuando hay sucursal
    'concreta: el periodo default configurado para la sucursal (1 si no hay).
    Friend Const FiltroTipoPeriodoSucursal As String =
        " AND periodo_id=COALESCE((SELECT periodo_default_id FROM nom_sucursal_config WHERE sucursal_id=@s),1)"

    'Claves del checklist de origen de fondos del pago de nómina.
    Public Const ClaveElegirFuentes As String = "PrenominaForm.chkElegirFuentes"
    Public Const ClaveDejarPorPagar As String = "PrenominaForm.chkDejarPorPagar"
    Public Const ClavePagarDeCualquierRepositorio As String = "PrenominaForm.chkPagarDeCualquierRepositorio"

    'Concepto del pago de nómina.
    Private Const ConceptoPagoNomina As String = "Pago de nomina"

    'Nombre del repositorio o de la caja/turno de donde salió el pago.
    Private Const SqlOrigenPago As String =
        "COALESCE(r.nombre, 'Caja ' || COALESCE(cc.codigo, '') || ' (turno #' || cm.caja_sesion_id || ')', '')"
    ''' <summary>
    ''' Pairs with SqlOrigenPago and expects the payment table aliased as p. A payment with a
    ''' repository shows the repository name. One tied to a cash movement shows the register code
    ''' and session number instead. If there is no session, PostgreSQL string concatenation yields
    ''' NULL and the expression falls back to an empty string.
    ''' </summary>
    Private Const SqlJoinsOrigenPago As String =
        " LEFT JOIN tes_repositorios_financieros r ON r.id = p.repositorio_id " &
        " LEFT JOIN ven_caja_movimientos cm ON cm.id = p.caja_movimiento_id " &
        " LEFT JOIN ven_caja_sesiones cs ON cs.id = cm.caja_sesion_id " &
        " LEFT JOIN cat_cajas cc ON cc.id = cs.caja_id "

    Private ReadOnly JornadaFija As TimeSpan = TimeSpan.FromHours(8)

    'Redondea/trunca un importe a la configuracion de la sucursal.
    'modoRedondeo: REDONDEAR (decimales estandar) o TRUNCAR (se quitan los
    'centavos sin redondear hacia arriba). decimales: 0-4.
    Public Function AjustarImporte(valor As Decimal, modo As String, decimales As Integer) As Decimal
        ' Clamps decimals to the range 0 to 4, so 7 behaves as 4 and -1 as 0.
        Dim d As Integer = System.Math.Max(0, System.Math.Min(4, decimales))
        ' Any other mode, including Nothing or an empty string, falls through to truncation; the
        ' comparison ignores case.
        If String.Equals(modo, "REDONDEAR", StringComparison.OrdinalIgnoreCase) Then
            ' Midpoints round away from zero: 2.345 at 2 decimals gives 2.35 and -2.345 gives
            ' -2.35, rather than rounding to the even digit.
            Return Decimal.Round(valor, d, MidpointRounding.AwayFromZero)
        End If
        ' Truncation scales up, drops the fraction toward zero and scales back: 12.3456 with 2
        ' decimals becomes 1234.56, then 1234, then 12.34; -12.3456 gives -12.34.
        Dim factor As Decimal = CDec(System.Math.Pow(10, d))
        Return Decimal.Truncate(valor * factor) / factor
    End Function

    'Calcula el rango [inicio, fin] que contiene la fecha de referencia segun
    'el tipo de periodo. Los rangos semanales respetan el dia de inicio de
    'semana de la sucursal (0=Dom ... 6=Sab). Los ciclos pagados (CATORCENAL,
    'QUINCENAL, MENSUAL) siguen calendarios fijos independientes del inicio de semana.
    Public Function PeriodoQueContiene(referencia As Date, tipoPeriodo As String, diaInicio As Integer) As (Inicio As Date, Fin As Date)
        ' Nothing is treated as SEMANAL, and the type is upper-cased and trimmed so " quincenal "
        ' still matches. Unrecognized types, DIARIO among them, reach Case Else and get a one-day
        ' range.
        Select Case (If(tipoPeriodo, "SEMANAL")).ToUpperInvariant().Trim()
            Case "SEMANAL"
                ' The week starts on the most recent diaInicio weekday on or before the reference
                ' date and spans seven days inclusive.
                Dim ini As Date = InicioDeSemanaPara(referencia, diaInicio)
                Return (ini, ini.AddDays(6))
            Case "CATORCENAL", "CATORCENA"
                Dim ancla As New Date(2024, 1, 1)
                ' Counts whole 14-day blocks from a fixed anchor, ignoring diaInicio. Floor rather
                ' than truncation keeps earlier dates in the right block: 3 days before the anchor
                ' gives -3/14, floored to -1, a block starting 14 days before the anchor. 20 days
                ' after it gives 1, a block covering days 14 to 27.
                Dim inicio As Long = CLng(Math.Floor((referencia.Date - ancla).TotalDays / 14.0)) * 14L
                Dim ini As Date = ancla.AddDays(inicio)
                Return (ini, ini.AddDays(13))
            Case "QUINCENAL"
                ' Days 1 to 15 form the first half and day 16 to the month's last day the second,
                ' so February in a non-leap year gives 16 to 28.
                If referencia.Day <= 15 Then
                    Return (New Date(referencia.Year, referencia.Month, 1), New Date(referencia.Year, referencia.Month, 15))
                Else
                    Return (New Date(referencia.Year, referencia.Month, 16), New Date(referencia.Year, referencia.Month, Date.DaysInMonth(referencia.Year, referencia.Month)))
                End If
            Case "MENSUAL"
                Return (New Date(referencia.Year, referencia.Month, 1), New Date(referencia.Year, referencia.Month, Date.DaysInMonth(referencia.Year, referencia.Month)))
            Case Else
                ' One-day range on the reference date with the time part dropped.
                Return (referencia.Date, referencia.Date)
        End Select
    End Function

    'Calcula el periodo SIGUIENTE al que termina en finPeriodoActual.
    Public Function SiguientePeriodo(finPeriodoActual As Date, tipoPeriodo As String, diaInicio As Integer) As (Inicio As Date, Fin As Date)
        ' Every range type is contiguous, so the day after a period's end falls in the next
        ' period. For example, a weekly period ending Sunday with a Monday start yields the next
        ' Monday through Sunday. If the date passed is not a real period end, the result is simply
        ' the period containing the following day.
        Return PeriodoQueContiene(finPeriodoActual.AddDays(1), tipoPeriodo, diaInicio)
    End Function

    Private Function InicioDeSemanaPara(referencia As Date, diaInicio As Integer) As Date
        ' Adding 7 before Mod keeps delta between 0 and 6 when the weekday number is below
        ' diaInicio. Tuesday (2) with a Wednesday start (3) gives (2-3+7) Mod 7 = 6, going back
        ' six days to the previous Wednesday.
        Dim delta As Integer = (CInt(referencia.DayOfWeek) - diaInicio + 7) Mod 7
        Return referencia.Date.AddDays(-delta)
    End Function

    'True si el tipo de periodo tiene un rango calculado automatico
    '(SEMANAL, CATORCENAL, QUINCENAL, MENSUAL o DIARIO).
    Public Function TipoConRango(tipoPeriodo As String) As Boolean
        Dim t As String = (If(tipoPeriodo, "")).ToUpperInvariant().Trim()
        ' DIARIO counts as having an automatic range here, although PeriodoQueContiene only serves
        ' it through its Case Else one-day range.
        Return {"SEMANAL", "CATORCENAL", "CATORCENA", "QUINCENAL", "MENSUAL", "DIARIO"}.Contains(t)
    End Function

    'Devuelve la descripcion del tipo de periodo asociado a un periodo_id.
    Public Function TipoDePeriodo(periodoId As Integer) As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As NpgsqlCommand = New NpgsqlCommand("SELECT UPPER(TRIM(descripcion)) FROM nom_periodos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", periodoId)
                ' An unknown id makes ExecuteScalar return Nothing, mapped to an empty string. A
                ' NULL description returns DBNull, whose ToString is also empty.
                Return If(cmd.ExecuteScalar(), "").ToString()
            End Using
        End Using
    End Function

    'Devuelve el periodo_default_id configurado para la sucursal. 0 si no
    'esta configurado o la sucursal no tiene entrada en nom_sucursal_config.
    Public Function PeriodoDefaultSucursal(sucursalId As Integer) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As NpgsqlCommand = New NpgsqlCommand("SELECT COALESCE(periodo_default_id,0) FROM nom_sucursal_config WHERE sucursal_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", sucursalId)
                Dim o As Object = cmd.ExecuteScalar()
                ' No config row yields Nothing and is returned as 0, the same value COALESCE gives
                ' when the column is NULL.
                If o Is Nothing OrElse IsDBNull(o) Then Return 0
                Return Convert.ToInt32(o)
            End Using
        End Using
    End Function

    'Devuelve (tipoPeriodo, diaInicio) para la sucursal dada, leyendo la
    'config guardada. Si no hay entrada devuelve defaults ("SEMANAL", 1).
    Public Function ObtenerConfiguracionPeriodo(sucursalId As Integer) As (TipoPeriodo As String, DiaInicio As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Delegates to the overload that takes an already open connection, which runs the
            ' actual query.
            Return ObtenerConfiguracionPeriodo(cn, sucursalId)
        End Using
    End Function

    Private Function ObtenerConfiguracionPeriodo(cn As NpgsqlConnection, sucursalId As Integer) As (TipoPeriodo As String, DiaInicio As Integer)
        ' Any exception from the query or the reads is swallowed and the method falls back to the
        ' defaults below.
        Try
            Using cmd As New NpgsqlCommand(
                "SELECT UPPER(TRIM(COALESCE(p.descripcion,'SEMANAL'))), COALESCE(c.dia_inicio_semana,1) " &
                "FROM nom_sucursal_config c LEFT JOIN nom_periodos p ON p.id = c.periodo_default_id " &
                "WHERE c.sucursal_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", sucursalId)
                ' Only the first matching row is used. Thanks to the LEFT JOIN, a config whose
                ' periodo_default_id matches no period still yields SEMANAL.
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    If dr.Read() Then
                        Return (dr.GetString(0), dr.GetInt16(1))
                    End If
                End Using
            End Using
        Catch
            'sin config, defaults
        End Try
        ' Reached when the branch has no config row or the read failed.
        Return ("SEMANAL", 1)
    End Function

    Public Function Calcular(periodoId As Integer, sucursalId As Integer, inicio As DateTime, fin As DateTime) As PrenominaCalculoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The public entry runs the calculation without a transaction.
            Return Calcular(cn, Nothing, periodoId, sucursalId, inicio, fin)
        End Using
    End Function

    Private Function Calcular(cn As NpgsqlConnection, tx As NpgsqlTransaction, periodoId As Integer, sucursalId As Integer, inicio As DateTime, fin As DateTime) As PrenominaCalculoDTO
        ' The request parameters are filled in before any checks, so even an early return carries
        ' them along with its Bloqueo message.
        Dim dto As New PrenominaCalculoDTO With {.PeriodoId = periodoId, .SucursalId = sucursalId, .FechaInicio = inicio, .FechaFin = fin}

        ' An inverted range returns before any database access, with Estado left unset.
        If inicio > fin Then
            dto.Bloqueo = "La fecha inicial no puede ser mayor a la fecha final."
            Return dto
        End If

        Dim pid As Integer = ObtenerPrenominaId(cn, tx, periodoId, sucursalId, inicio, fin)
        ' A saved run with the same period, branch and dates that is already CERRADA is loaded as
        ' stored instead of being recomputed.
        If pid > 0 AndAlso ObtenerEstado(cn, tx, pid).Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            CargarGuardada(cn, tx, pid, dto)
            dto.PrenominaId = pid
            dto.Estado = "CERRADA"
            Return dto
        End If

        ' When ExisteCierrePosterior reports a closed run for fin, the result is marked BLOQUEADA
        ' with no employees or totals. The message shows the latest close date, or the word
        ' "posterior" when none is found.
        If ExisteCierrePosterior(cn, tx, periodoId, sucursalId, fin) Then
            Dim ultimoCierre As Date? = ObtenerUltimoCierre(cn, tx, periodoId, sucursalId)
            dto.Estado = "BLOQUEADA"
            dto.Bloqueo = "Ya existe una prenomina cerrada del mismo tipo con fecha fin " & If(ultimoCierre.HasValue, ultimoCierre.Value.ToString(FormatoPos.FormatoFecha), "posterior") & ". No se pueden generar, recalcular ni guardar prenominas anteriores o iguales a ese cierre."
            Return dto
        End If

        ' The warning about an earlier open payroll is informational and does not stop the
        ' calculation.
        dto.Advertencia = AvisoNominaAnteriorSinCerrar(cn, tx, sucursalId, inicio)

        ' Both adjustments run before any employee is loaded or computed, on the same connection
        ' and transaction as the reads that follow.
        AjustarAdelantosAlPeriodo(cn, tx, sucursalId)
        RecalcularAperturas(cn, tx, inicio, fin)

        dto.PrenominaId = pid
        ' A range never saved reports SIN GUARDAR; a saved run that is still open re-reads its
        ' current state.
        dto.Estado = If(pid > 0, ObtenerEstado(cn, tx, pid), "SIN GUARDAR")

        ' Concept rows are loaded once and reused for every employee; CalcularEmpleado clears each
        ' row before using it.
        Dim conceptos As DataTable = CargarConceptos(cn, tx, periodoId)
        Dim empleados As DataTable = CargarEmpleados(cn, tx, periodoId, sucursalId)
        For Each er As DataRow In empleados.Rows
            dto.Empleados.Add(CalcularEmpleado(cn, tx, er, conceptos, periodoId, inicio, fin))
        Next

        For Each e As PrenominaEmpleadoDTO In dto.Empleados
            dto.TotalSueldoBase += e.SueldoBase
            ' TotalBonos includes travel on top of bonuses, while TotalViajes reports travel
            ' alone. TotalDeducciones adds absence discounts to the capped deductions, loans and
            ' advances actually charged.
            dto.TotalBonos += e.Bonos + e.Viajes
            dto.TotalViajes += e.Viajes
            dto.TotalDeducciones += e.DescuentoFaltas + e.Deducciones + e.Prestamos + e.Adelantos
            dto.TotalNeto += e.Neto
        Next

        Return dto
    End Function

    Private Function CalcularEmpleado(cn As NpgsqlConnection, tx As NpgsqlTransaction, empleado As DataRow, conceptos As DataTable, periodoId As Integer, inicio As DateTime, fin As DateTime) As PrenominaEmpleadoDTO
        ' Builds one employee's result in stages: attendance and base pay, then concept rows, then
        ' automatic attendance rows, then capping of deductions, advances and loans, and finally
        ' the net.
        Dim empleadoId As Integer = CType(empleado("id"), Integer)
        Dim sueldo As Decimal = ValorDecimal(empleado("sueldo"))
        Dim tipoPago As String = empleado("tipo_pago").ToString()
        'Redondeo/truncamiento a la configuracion de la sucursal del empleado;
        'normaliza errores de coma flotante para que el PDF no muestre decimales colgados.
        Dim modoRedondeo As String = empleado("modo_redondeo_nomina").ToString()
        Dim decimalesNomina As Integer = ValorEntero(empleado("decimales_nomina"), 0)

        ' Attendance is computed once and feeds base pay, the absence discount, the rule variables
        ' and each automatic row below.
        Dim asistencia As AsistenciaPeriodoDTO = CalcularAsistencia(cn, tx, empleado, inicio, fin)
        Dim sueldoBase As Decimal = AjustarImporte(CalcularSueldoBase(sueldo, tipoPago, empleado, asistencia, inicio, fin), modoRedondeo, decimalesNomina)
        Dim descuentoFaltas As Decimal = AjustarImporte(CalcularDescuentoFaltas(sueldo, tipoPago, empleado, asistencia, inicio, fin), modoRedondeo, decimalesNomina)
        Dim vars = CrearVariables(empleado, asistencia)

        Dim e As New PrenominaEmpleadoDTO With {.EmpleadoId = empleadoId, .SucursalId = ValorEntero(empleado("sucursal_id"), 0), .Empleado = empleado("empleado").ToString(), .Numero = empleado("numero_empleado").ToString(), .Sucursal = empleado("sucursal").ToString(), .TipoPago = tipoPago, .SueldoBase = sueldoBase, .DiasTrabajados = DiasTrabajadosMostrados(empleado, asistencia.DiasTrabajados), .Faltas = asistencia.Faltas, .Justificadas = asistencia.Justificadas, .Retardos = asistencia.Retardos, .DescuentoFaltas = descuentoFaltas}
        Dim bonos As Decimal = 0D, viajes As Decimal = 0D, deducciones As Decimal = 0D

        'Las deducciones se acumulan SIN descontar todavia: si sueldo +
        'percepciones no alcanzan para cubrir todos los cargos, se topan
        'despues con RepartirDescuentos y el que no entra en el neto no se
        'cobra (nunca se arrastra deuda al siguiente periodo).
        Dim pendientesDeduccion As New List(Of (Idx As Integer, Importe As Decimal))

        For Each c As DataRow In conceptos.Rows
            ' The shared concept row is cleared before the two lookups below, which receive the
            ' row; its captura_* values are read afterwards, so nothing from the previous employee
            ' remains.
            LimpiarEstadoConcepto(c)
            Dim id As Integer = CType(c("id"), Integer)
            Dim tieneAsignacion As Boolean = ConceptoAsignadoAlEmpleado(cn, tx, empleadoId, id, inicio, fin, c)
            Dim tieneCaptura As Boolean = CapturaConcepto(cn, tx, empleadoId, id, inicio, fin, c)
            Dim aplicacion As String = c("tipo_aplicacion").ToString().ToUpperInvariant()

            ' Loan-type concepts are skipped here; loans enter only through CalcularPrestamos and
            ' the cap further down.
            If aplicacion = "PRESTAMO" Then
                Continue For
            End If

            ' A concept counts only if it is assigned to the employee or captured for the range.
            If Not tieneAsignacion AndAlso Not tieneCaptura Then
                Continue For
            End If

            Dim importeAprobado As Boolean = ValorBooleano(c("captura_aprobado"))
            Dim cumpleRegla As Boolean = ReglaPermiteConcepto(c, vars)

            ' Cancellation is checked before the rule and the approval, so a cancelled capture is
            ' listed at zero even if it was also approved.
            If ValorBooleano(c("captura_cancelado")) Then
                Dim nota As String = Texto(c("captura_cancelado_nota"))
                Dim usuario As String = Texto(c("captura_cancelado_usuario"))
                e.Conceptos.Add(DetalleDeConcepto(c, aplicacion, 0D, "Dado de baja" & If(nota = "", "", ": " & nota) & If(usuario = "", "", " - " & usuario)))
                Continue For
            End If

            ' An approved capture is paid even when the concept's rule rejects it.
            If Not cumpleRegla AndAlso Not importeAprobado Then
                e.Conceptos.Add(DetalleDeConcepto(c, aplicacion, 0D, "No aplica por regla"))
                Continue For
            End If

            Dim importe As Decimal = AjustarImporte(CalcularImporteConcepto(c, sueldoBase), modoRedondeo, decimalesNomina)
            ' Zero amounts are dropped silently, except for CAPTURA_NOMINA concepts or captured
            ' concepts, which still show a zero row.
            If importe = 0D AndAlso aplicacion <> "CAPTURA_NOMINA" AndAlso Not tieneCaptura Then
                Continue For
            End If

            Dim tipoConcepto As String = c("tipo").ToString()

            'Clasifica el importe del renglon por su tipo (PERCEPCION / VIAJE /
            'DEDUCCION).
            Dim esDeduccion As Boolean = Not ConceptoNominaTipo.EsPercepcion(tipoConcepto)
            If esDeduccion Then
                deducciones += importe
            ElseIf ConceptoNominaTipo.EsViaje(tipoConcepto) Then
                viajes += importe
            Else
                bonos += importe
            End If

            Dim estado As String = ""
            If importeAprobado Then
                Dim nota As String = Texto(c("captura_autorizo_nota"))
                Dim usuario As String = Texto(c("captura_autorizo_usuario"))
                estado = "Autorizado" & If(nota = "", "", ": " & nota) & If(usuario = "", "", " - " & usuario)
            End If

            e.Conceptos.Add(DetalleDeConcepto(c, aplicacion, importe, estado))

            If esDeduccion AndAlso importe > 0D Then
                ' Positive deductions keep their row index in concept order, so the capping step
                ' can rewrite exactly those rows.
                pendientesDeduccion.Add((e.Conceptos.Count - 1, importe))
            End If
        Next

        'Prestamos y adelantos son deducciones: entran al mismo reparto.
        Dim hayPrestamoDiferido As Boolean = PrestamoDiferido(cn, tx, empleadoId, periodoId, inicio, fin)
        Dim prestamoSugerido As Decimal = AjustarImporte(CalcularPrestamos(cn, tx, empleadoId, periodoId, inicio, fin), modoRedondeo, decimalesNomina)
        Dim adelantosDelPeriodo = CargarAdelantosDelPeriodo(cn, tx, empleadoId, inicio, fin)

        ' The amount is already in e.DescuentoFaltas; this row only lists it with its counts.
        If descuentoFaltas > 0D Then
            Dim detalleFaltas As String = asistencia.Faltas & " falta(s) descontadas"
            If asistencia.SinGoceSueldo > 0 Then
                detalleFaltas = detalleFaltas & " + " & asistencia.SinGoceSueldo & " dia(s) de permiso sin goce de sueldo"
            End If
            e.Conceptos.Add(Detalle(0, "Descuento por faltas", "DEDUCCION", "ASISTENCIA", "Faltas del periodo", descuentoFaltas, detalleFaltas))
        End If

        'Cada turno incompleto descuenta medio dia de sueldo diario
        If asistencia.MediosDias > 0 Then
            ' Half a daily wage per incomplete shift: a daily wage of 400 and 3 such shifts gives
            ' 400 × 0.5 × 3 = 600. The amount goes into DescuentoFaltas, so it reduces the amount
            ' available before the cap instead of being capped itself.
            Dim descuentoTurnos = AjustarImporte(CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia, inicio, fin) * 0.5D * asistencia.MediosDias, modoRedondeo, decimalesNomina)
            If descuentoTurnos > 0D Then
                deducciones += 0D
                e.Conceptos.Add(Detalle(0, "Turno incompleto", "DEDUCCION", "ASISTENCIA", "Turno menor a jornada", descuentoTurnos, asistencia.MediosDias & " turno(s) incompleto(s) - medio dia c/u"))
                e.DescuentoFaltas += descuentoTurnos
            End If
        End If

        ' — Faltas justificadas: informativo, no genera deducción
        If asistencia.Justificadas > 0 Then
            ' Zero-amount INFO rows like this one and the holiday row below do not change any
            ' total.
            e.Conceptos.Add(Detalle(0, "Faltas justificadas", "INFO", "ASISTENCIA", "Justificacion de asistencia", 0D, asistencia.Justificadas & " fecha(s) justificadas"))
        End If

        ' — Días festivos: INFO informativo que lista cuántos cayeron en el periodo
        If asistencia.Festivos > 0 Then
            e.Conceptos.Add(Detalle(0, "Días festivos", "INFO", "ASISTENCIA", "Descanso obligatorio (LFT art. 74)", 0D, asistencia.Festivos & " día(s) de descanso obligatorio pagado(s)"))
        End If

        'Horas extras de las checadas de asistencia: bono a tarifa doble.
        'Quedan aprobadas por defecto.
        If asistencia.HorasExtras > 0D Then
            ' The overtime amount is added to bonos and its row starts approved.
            Dim montoHe = AjustarImporte(CalcularPagoHorasExtras(sueldo, tipoPago, empleado, asistencia, inicio, fin), modoRedondeo, decimalesNomina)
            If montoHe > 0D Then
                bonos += montoHe
                Dim heRen = Detalle(0, "Horas extras", "BONO", "ASISTENCIA", "Calc. auto", montoHe, asistencia.HorasExtras.ToString("0.00") & " h extra en " & asistencia.DiasConHorasExtras & " dia(s) x tarifa doble")
                heRen.HorasExtra = asistencia.HorasExtras
                heRen.DiasHorasExtra = asistencia.DiasConHorasExtras
                heRen.TipoHorasSat = "01"
                heRen.Aprobado = "Si"
                e.Conceptos.Add(heRen)
            End If
        End If

        'Festivo trabajado con salario doble (LFT art. 75) si el empleado
        'lo tiene habilitado; el renglon arranca aprobado.
        If asistencia.FestivosTrabajados > 0 AndAlso ValorBooleano(empleado("festivo_pago_doble")) Then
            Dim montoFest = AjustarImporte(DiasFestivosPos.PagoFestivoTrabajado(CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia, inicio, fin), asistencia.FestivosTrabajados, True), modoRedondeo, decimalesNomina)
            If montoFest > 0D Then
                bonos += montoFest
                Dim festivoRen = Detalle(0, "Festivo trabajado", "BONO", "ASISTENCIA", "Calc. auto", montoFest, asistencia.FestivosTrabajados & " festivo(s) trabajado(s) — salario doble (LFT art. 75)")
                festivoRen.Aprobado = "Si"
                e.Conceptos.Add(festivoRen)
            End If
        End If

        ' The accumulated sums are adjusted once more before capping, so the cap works on rounded
        ' figures.
        e.Bonos = AjustarImporte(bonos, modoRedondeo, decimalesNomina)
        e.Viajes = AjustarImporte(viajes, modoRedondeo, decimalesNomina)
        e.Deducciones = AjustarImporte(deducciones, modoRedondeo, decimalesNomina)

        'El orden del reparto define que cobra primero: deducciones ->
        'adelantos -> prestamo.
        Dim reparto = NominaTopeDeudasPos.RepartirDescuentos(e.SueldoBase + e.Bonos + e.Viajes - e.DescuentoFaltas, e.Deducciones, adelantosDelPeriodo.Select(Function(f) AjustarImporte(f.Item2, modoRedondeo, decimalesNomina)), prestamoSugerido)

        ' From here on, Deducciones holds only the part that fits.
        e.Deducciones = reparto.Deducciones

        'Deducciones topadas: el que no entra en el neto NO se cobra ni se
        'arrastra. El tope se aplica en orden capturado.
        If reparto.DeduccionesNoCobradas > 0D AndAlso pendientesDeduccion.Count > 0 Then
            ' RepartirEnOrden spreads the capped total over the pending rows in capture order.
            ' Each row that receives less than its amount gets the charged amount and an
            ' explanatory note, while fully covered rows are left unchanged.
            Dim cobradas = NominaTopeDeudasPos.RepartirEnOrden(pendientesDeduccion.Select(Function(p) p.Importe).ToList(), reparto.Deducciones)
            For i As Integer = 0 To pendientesDeduccion.Count - 1
                If cobradas(i) < pendientesDeduccion(i).Importe Then
                    Dim renglon As PrenominaConceptoDTO = e.Conceptos(pendientesDeduccion(i).Idx)
                    renglon.Importe = cobradas(i)
                    renglon.Observacion = If(String.IsNullOrWhiteSpace(renglon.Observacion), "", renglon.Observacion & " - ") & "NO SE COBRO COMPLETO: se descuenta " & cobradas(i).ToString("C2") & " de " & pendientesDeduccion(i).Importe.ToString("C2") & " porque el sueldo del periodo no alcanza. Los " & (pendientesDeduccion(i).Importe - cobradas(i)).ToString("C2") & " restantes NO se arrastran: revisa el importe capturado o registralo como prestamo."
                End If
            Next
        End If

        'Adelantos: se pagan completos a como van llegando. Si el sueldo del
        'periodo no alcanza alguno, NO se cobra parcial; se avisa al detalle.
        If reparto.Adelantos > 0D OrElse reparto.AdelantosPospuestos > 0D Then
            Dim obs As String = "Adelantos pendientes hasta " & fin.ToString(FormatoPos.FormatoFecha)
            If reparto.AdelantosPospuestos > 0D Then
                Dim sueldoPeriodo As Decimal = e.SueldoBase + e.Bonos + e.Viajes - e.DescuentoFaltas
                Dim mayorAdelanto As Decimal = 0D
                For Each adl In adelantosDelPeriodo
                    Dim m = AjustarImporte(adl.Item2, modoRedondeo, decimalesNomina)
                    If m > mayorAdelanto Then mayorAdelanto = m
                Next
                ' Advances are never split, so one larger than the whole amount available can
                ' never fit, and the note advises replacing it with a loan. Example: available
                ' 2,000 and an advance of 2,500. Otherwise the note states what was charged and
                ' what moves to the next period.
                If mayorAdelanto > sueldoPeriodo Then
                    obs = "NO SE VA A PODER COBRAR: hay un adelanto de " & mayorAdelanto.ToString("C2") & " y en todo el periodo gano " & sueldoPeriodo.ToString("C2") & ". Un adelanto se descuenta completo en una sola nomina, asi que tampoco va a caber el periodo que viene. Cancelalo y registralo como PRESTAMO con un abono por periodo."
                Else
                    obs = "Se descuenta " & reparto.Adelantos.ToString("C2") & " de " & (reparto.Adelantos + reparto.AdelantosPospuestos).ToString("C2") & ": el sueldo del periodo no alcanza. Quedan " & reparto.AdelantosPospuestos.ToString("C2") & " para el proximo periodo."
                End If
            End If
            ' The row is a DEDUCCION only when some advance was charged; if everything was
            ' postponed it is INFO with amount 0.
            e.Conceptos.Add(Detalle(0, "Adelantos", If(reparto.Adelantos > 0D, "DEDUCCION", "INFO"), "ADELANTO", "Adelantos pendientes", reparto.Adelantos, obs))
        End If

        If reparto.Prestamos > 0D OrElse prestamoSugerido > 0D Then
            Dim obs As String = "Descuento sugerido por prestamos activos"
            If reparto.PrestamosPospuestos > 0D Then
                obs = "Se descuenta " & reparto.Prestamos.ToString("C2") & " de " & prestamoSugerido.ToString("C2") & ": el sueldo del periodo no alcanza. Quedan " & reparto.PrestamosPospuestos.ToString("C2") & " pendientes para el proximo periodo."
            End If
            If reparto.Prestamos > 0D Then
                ' The charged loan total is split per loan by DesglosePrestamos, and only the
                ' first row carries the observation.
                Dim desglose = DesglosePrestamos(cn, tx, empleadoId, reparto.Prestamos, fin)
                For i As Integer = 0 To desglose.Count - 1
                    e.Conceptos.Add(Detalle(desglose(i).Item1, desglose(i).Item2, "DEDUCCION", "PRESTAMO", "Prestamo activo", desglose(i).Item3, If(i = 0, obs, "")))
                Next
            Else
                e.Conceptos.Add(Detalle(0, "Prestamo", "INFO", "PRESTAMO", "Prestamo activo", 0D, obs))
            End If
        ElseIf hayPrestamoDiferido Then
            e.Conceptos.Add(Detalle(0, "Prestamo diferido", "INFO", "PRESTAMO", "Descuento omitido", 0D, "Descuento de prestamo diferido para este periodo"))
        End If

        e.Prestamos = reparto.Prestamos
        ' The loan balance is read separately from this period's charge.
        e.SaldoPrestamos = SaldoPrestamosEmpleado(cn, tx, empleadoId)
        e.Adelantos = reparto.Adelantos
        ' Tope names each category that did not fully fit, with the amount left out.
        If reparto.HuboTope Then
            Dim partes As New List(Of String)
            If reparto.DeduccionesNoCobradas > 0D Then partes.Add("deducciones " & reparto.DeduccionesNoCobradas.ToString("C2"))
            If reparto.AdelantosPospuestos > 0D Then partes.Add("adelantos " & reparto.AdelantosPospuestos.ToString("C2"))
            If reparto.PrestamosPospuestos > 0D Then partes.Add("prestamo " & reparto.PrestamosPospuestos.ToString("C2"))
            e.Tope = "No cupo: " & String.Join(", ", partes)
        End If
        ' The net uses the capped figures. Example: base 3,000 + bonuses 500 + travel 200 -
        ' absences 400 - deductions 300 - loans 250 - advances 500 = 2,250.
        e.Neto = AjustarImporte(e.SueldoBase + e.Bonos + e.Viajes - e.DescuentoFaltas - e.Deducciones - e.Prestamos - e.Adelantos, modoRedondeo, decimalesNomina)

        Return e
    End Function

End Module
