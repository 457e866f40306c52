' Computes pre-payroll concept amounts and loan and advance deductions, loads the employee and
' concept rows they use, and builds detail DTOs. The concept rows from CargarConceptos carry empty
' placeholder columns (valor_asignado and the captura_* set). LimpiarEstadoConcepto resets them,
' ConceptoAsignadoAlEmpleado and CapturaConcepto fill them per employee, and ValorConcepto,
' CalcularImporteConcepto and DetalleDeConcepto read them. Because the loaders write only when
' they find a row, the same DataRow must be cleared before it is reused for another employee.
' Every database helper runs on the caller's connection and transaction. AjustarAdelantosAlPeriodo
' assigns payroll dates to advances that CargarAdelantosDelPeriodo later matches exactly.
Imports Npgsql

Partial Public Module NominaPrenominaPos

    ' =================================================================
    ' HELPERS DE CONCEPTOS Y PRESTAMOS
    ' =================================================================

    Private Function ReglaPermiteConcepto(concepto As DataRow,
                                          variables As Dictionary(Of String, Object)) As Boolean
        ' A concept whose name contains "puntual" in any letter case is refused when the employee
        ' has any absences, before any configured rule is checked. variables must hold a "faltas"
        ' key, because the Dictionary indexer throws KeyNotFoundException when the key is missing.
        If concepto("descripcion").ToString().IndexOf("puntual", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
           ValorEntero(variables("faltas"), 0) > 0 Then Return False

        Dim campo As String = concepto("regla_campo").ToString()
        Dim operador As String = concepto("regla_operador").ToString()
        Dim valor As String = concepto("regla_valor").ToString()
        Dim accion As String = concepto("regla_accion").ToString().ToUpperInvariant()

        ' A concept without a configured condition field or operator is always payable.
        If campo = "" OrElse operador = "" Then Return True
        ' Only the NO_PAGAR_CONCEPTO action can block payment. Any other action, including an
        ' empty one, leaves the concept payable whatever the condition says.
        If accion <> "NO_PAGAR_CONCEPTO" Then Return True

        ' A field that is absent from variables is passed as Nothing, which EvaluarCondicion
        ' treats as "". So a rule of the form field "=" "" blocks the concept when the field is
        ' missing.
        Dim valorActual As Object = If(variables.ContainsKey(campo), variables(campo), Nothing)
        ' The concept is paid when the condition is false. For example, with field faltas,
        ' operator ">=", value "3" and faltas = 2, the check 2 >= 3 is false and the concept is
        ' paid.
        Return Not EvaluarCondicion(valorActual, operador, valor)
    End Function

    ''' <summary>
    ''' Compares numerically when both sides parse as Decimal under the current culture. Otherwise
    ''' it compares as text, and text supports only "=" and "&lt;&gt;", ignoring letter case.
    ''' </summary>
    Private Function EvaluarCondicion(valorActual As Object,
                                      operador As String,
                                      valorRegla As String) As Boolean
        Dim dActual As Decimal
        Dim dRegla As Decimal
        If Decimal.TryParse(If(valorActual, "").ToString(), dActual) AndAlso
           Decimal.TryParse(valorRegla, dRegla) Then
            ' If both values are numeric but the operator is not one of these six, execution falls
            ' through to the text comparison below.
            Select Case operador
                Case "="  : Return dActual = dRegla
                Case "<>" : Return dActual <> dRegla
                Case ">"  : Return dActual > dRegla
                Case ">=" : Return dActual >= dRegla
                Case "<"  : Return dActual < dRegla
                Case "<=" : Return dActual <= dRegla
            End Select
        End If
        ' Text fallback: "activo" = "ACTIVO" is true. With null valorActual, sActual is "".
        Dim sActual As String = If(valorActual, "").ToString()
        Select Case operador
            Case "=" : Return String.Equals(sActual, valorRegla, StringComparison.OrdinalIgnoreCase)
            Case "<>" : Return Not String.Equals(sActual, valorRegla, StringComparison.OrdinalIgnoreCase)
            ' Ordering operators on non-numeric values, and unknown operators, always evaluate to
            ' False.
            Case Else : Return False
        End Select
    End Function

    Private Function CalcularImporteConcepto(concepto As DataRow, sueldoBase As Decimal) As Decimal
        Dim valor As Decimal = ValorConcepto(concepto)
        Dim factor As Decimal = ValorDecimal(concepto("factor"))
        ' A captured factor counts only for concepts editable in pre-payroll. A NULL capture, or a
        ' non-editable concept, gives 0, so the factor branch below falls back to valor × factor.
        Dim capturaFactor As Decimal = If(EsEditablePrenomina(concepto), If(IsDBNull(concepto("captura_factor")), 0D, ValorDecimal(concepto("captura_factor"))), 0D)
        Dim tipoValor As String = concepto("tipo_valor").ToString().ToUpperInvariant()
        Dim tipoCalculo As String = concepto("tipo_calculo").ToString().ToUpperInvariant()

        ' Applies to FACTOR and DIAS calculation types that have a positive factor. For example, a
        ' capture of 3 days with factor 250 gives 750. With no capture and valor 2, it gives 2 ×
        ' 250 = 500. A factor of 0 or less skips this branch.
        If tipoCalculo.Contains("FACTOR") OrElse tipoCalculo.Contains("DIAS") Then
            If capturaFactor > 0 AndAlso factor > 0 Then Return capturaFactor * factor
            If factor > 0 Then Return valor * factor
        End If
        ' Percentage is applied only when the factor branch did not return. For example,
        ' sueldoBase 8000 and valor 5 give 8000 × 5 / 100 = 400. Any other tipo_valor returns the
        ' value as is.
        If tipoValor = "PORCENTAJE" Then Return sueldoBase * valor / 100D
        Return valor
    End Function

    ''' <summary>
    ''' Picks the value in order of precedence. For a non-editable concept: the employee override,
    ''' then the catalog value; a pre-payroll capture is ignored. For an editable concept: the
    ''' capture first, then the override, then the catalog value.
    ''' </summary>
    Private Function ValorConcepto(concepto As DataRow) As Decimal
        If Not EsEditablePrenomina(concepto) Then
            Return If(Not IsDBNull(concepto("valor_asignado")),
                      ValorDecimal(concepto("valor_asignado")),
                      ValorDecimal(concepto("valor")))
        End If
        If Not IsDBNull(concepto("captura_valor")) Then Return ValorDecimal(concepto("captura_valor"))
        If Not IsDBNull(concepto("valor_asignado")) Then Return ValorDecimal(concepto("valor_asignado"))
        Return ValorDecimal(concepto("valor"))
    End Function

    ''' <summary>
    ''' Reads the flag through ValorBooleano, so NULL and other non-boolean values are handled by
    ''' that helper.
    ''' </summary>
    Private Function EsEditablePrenomina(concepto As DataRow) As Boolean
        Return ValorBooleano(concepto("editable_prenomina"))
    End Function

    ''' <summary>
    ''' Splits an already computed loan deduction total across the employee's active loans, oldest
    ''' first. The PrestamoId element holds the loan's concept id (0 when it has none), not the loan
    ''' id. Loans that share both concept id and name are therefore merged into one entry.
    ''' </summary>
    Private Function DesglosePrestamos(cn As NpgsqlConnection,
                                       tx As NpgsqlTransaction,
                                       empleadoId As Integer,
                                       total As Decimal,
                                       fin As Date) As List(Of (PrestamoId As Integer, Descripcion As String, Monto As Decimal))
        Dim desglose As New List(Of (PrestamoId As Integer, Descripcion As String, Monto As Decimal))
        Dim pendiente As Decimal = total

        Using cmd As New NpgsqlCommand(
            "SELECT p.saldo_pendiente, p.monto_descuento, COALESCE(p.concepto_id,0), COALESCE(c.nombre,'Prestamo') " &
            "FROM nom_prestamos p LEFT JOIN nom_conceptos c ON c.id = p.concepto_id " &
            "WHERE p.empleado_id=@e AND p.estado='ACTIVO' AND p.saldo_pendiente > 0 " &
            "AND p.fecha_prestamo::date <= @fin " &
            "ORDER BY p.fecha_prestamo, p.id", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@fin", fin.Date)
            Using reader = cmd.ExecuteReader()
                ' Stops as soon as the total is fully assigned, so later loans get nothing.
                While reader.Read() AndAlso pendiente > 0
                    Dim saldo As Decimal = reader.GetDecimal(0)
                    Dim cuota As Decimal = reader.GetDecimal(1)
                    Dim conceptoId As Integer = reader.GetInt32(2)
                    Dim descripcion As String = reader.GetString(3)
                    ' Each loan takes the smallest of its balance, its installment and what
                    ' remains. For example, with total 700, loan A (balance 300, installment 500)
                    ' and loan B (balance 1000, installment 500), A takes 300 and B takes 400.
                    Dim aplicar As Decimal = Math.Min(Math.Min(saldo, cuota), pendiente)
                    If aplicar > 0 Then
                        pendiente -= aplicar
                        Dim idx = desglose.FindIndex(Function(item) item.PrestamoId = conceptoId AndAlso item.Descripcion = descripcion)
                        If idx < 0 Then
                            desglose.Add((conceptoId, descripcion, aplicar))
                        Else
                            desglose(idx) = (conceptoId, descripcion, desglose(idx).Monto + aplicar)
                        End If
                    End If
                End While
            End Using
        End Using

        ' With no qualifying loans, or with a total of zero or less, the whole total becomes one
        ' generic line with id 0.
        If desglose.Count = 0 Then
            desglose.Add((0, "Prestamo", total))
        ElseIf pendiente <> 0 Then
            desglose(0) = (desglose(0).PrestamoId, desglose(0).Descripcion, desglose(0).Monto + pendiente)
        End If
        Return desglose
    End Function

    ''' <summary>
    ''' Sums every outstanding active balance of the employee, with no period or date filter.
    ''' </summary>
    Private Function SaldoPrestamosEmpleado(cn As NpgsqlConnection,
                                             tx As NpgsqlTransaction,
                                             empleadoId As Integer) As Decimal
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(saldo_pendiente),0) FROM nom_prestamos " &
            "WHERE empleado_id=@e AND estado='ACTIVO' AND saldo_pendiente > 0", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Return ValorDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Returns 0 when the loan deduction is deferred for this exact period. Otherwise it sums
    ''' LEAST(balance, installment) per loan. Only loans tied to this period or to no period, dated
    ''' on or before fin, are counted. For example, a balance of 200 with an installment of 500
    ''' contributes 200.
    ''' </summary>
    Private Function CalcularPrestamos(cn As NpgsqlConnection,
                                       tx As NpgsqlTransaction,
                                       empleadoId As Integer,
                                       periodoId As Integer,
                                       inicio As Date,
                                       fin As Date) As Decimal
        If PrestamoDiferido(cn, tx, empleadoId, periodoId, inicio, fin) Then Return 0D
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(LEAST(saldo_pendiente, monto_descuento)),0) FROM nom_prestamos " &
            "WHERE empleado_id=@e AND estado='ACTIVO' AND saldo_pendiente > 0 " &
            "AND (periodo_id=@p OR periodo_id IS NULL) AND fecha_prestamo::date <= @fin", cn, tx)
            cmd.Parameters.AddWithValue("@fin", fin.Date)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@p", periodoId)
            Return ValorDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' The deferral must match employee, period and both dates exactly. A deferral recorded with
    ''' different dates does not apply.
    ''' </summary>
    Private Function PrestamoDiferido(cn As NpgsqlConnection,
                                      tx As NpgsqlTransaction,
                                      empleadoId As Integer,
                                      periodoId As Integer,
                                      inicio As Date,
                                      fin As Date) As Boolean
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FROM nom_prenomina_prestamos_diferidos " &
            "WHERE empleado_id=@e AND periodo_id=@p AND fecha_inicio=@i AND fecha_fin=@f AND activo",
            cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@p", periodoId)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Returns active, unapplied advances whose assigned payroll dates equal inicio and fin
    ''' exactly, ordered by date and id. It depends on fecha_nomina_inicio and fecha_nomina_fin
    ''' having been set, as AjustarAdelantosAlPeriodo does.
    ''' </summary>
    Private Function CargarAdelantosDelPeriodo(cn As NpgsqlConnection,
                                               tx As NpgsqlTransaction,
                                               empleadoId As Integer,
                                               inicio As Date,
                                               fin As Date) As List(Of (Id As Integer, Cantidad As Decimal))
        Dim lista As New List(Of (Integer, Decimal))
        Using cmd As New NpgsqlCommand(
            "SELECT id, cantidad FROM nom_adelantos " &
            "WHERE empleado_id=@e AND estado='ACTIVO' AND NOT aplicado " &
            "AND fecha_nomina_inicio=@i AND fecha_nomina_fin=@f " &
            "ORDER BY fecha, id", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add((dr.GetInt32(0), dr.GetDecimal(1)))
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Moves each pending, non-postponed advance of the branch into the period containing its date.
    ''' When that period is already closed, it moves the advance to the first open period after it.
    ''' </summary>
    Private Sub AjustarAdelantosAlPeriodo(cn As NpgsqlConnection,
                                           tx As NpgsqlTransaction,
                                           sucursalId As Integer)
        ' A branch id of 0 or less means no branch, and nothing is adjusted.
        If sucursalId <= 0 Then Exit Sub
        Dim periodoBase = ObtenerConfiguracionPeriodo(cn, sucursalId)
        Dim pendientes As New List(Of (Id As Integer, Fecha As Date))
        ' All ids are read and the reader is closed before any UPDATE runs. An Npgsql connection
        ' cannot run another command while a reader is still open on it.
        Using cmd As New NpgsqlCommand(
            "SELECT id, fecha FROM nom_adelantos " &
            "WHERE sucursal_id=@s AND estado='ACTIVO' AND NOT aplicado " &
            "AND NOT COALESCE(postergado,FALSE)", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    pendientes.Add((dr.GetInt32(0), dr.GetDateTime(1).Date))
                End While
            End Using
        End Using
        For Each adelanto In pendientes
            Dim periodo = PeriodoQueContiene(adelanto.Fecha, periodoBase.TipoPeriodo, periodoBase.DiaInicio)
            Dim saltos = 0
            ' The 60-step limit stops an endless walk through closed periods. After 60 jumps the
            ' advance keeps the period it reached, even if that period is closed.
            While PeriodoCerrado(cn, tx, sucursalId, periodo.Inicio, periodo.Fin) AndAlso saltos < 60
                periodo = SiguientePeriodo(periodo.Fin, periodoBase.TipoPeriodo, periodoBase.DiaInicio)
                saltos += 1
            End While
            ' IS DISTINCT FROM treats NULL as a value. Rows with no dates yet get set, while rows
            ' already on the target period are not touched and keep their updated_at.
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_adelantos SET fecha_nomina_inicio=@i, fecha_nomina_fin=@f, updated_at=now() " &
                "WHERE id=@id AND (fecha_nomina_inicio IS DISTINCT FROM @i OR fecha_nomina_fin IS DISTINCT FROM @f)",
                cn, tx)
                cmd.Parameters.AddWithValue("@i", periodo.Inicio)
                cmd.Parameters.AddWithValue("@f", periodo.Fin)
                cmd.Parameters.AddWithValue("@id", adelanto.Id)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Checks whether a closed pre-payroll exists for the branch with these exact dates and the
    ''' branch's default period. The period falls back to 1 when the branch has no configuration row
    ''' or the default is NULL.
    ''' </summary>
    Private Function PeriodoCerrado(cn As NpgsqlConnection,
                                    tx As NpgsqlTransaction,
                                    sucursalId As Integer,
                                    inicio As Date,
                                    fin As Date) As Boolean
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FROM nom_prenominas " &
            "WHERE sucursal_id=@s AND fecha_inicio=@i AND fecha_fin=@f AND estado='CERRADA' " &
            "AND periodo_id=COALESCE((SELECT periodo_default_id FROM nom_sucursal_config WHERE sucursal_id=@s),1)",
            cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function


    ' =================================================================
    ' CARGADORES DE DATOS
    ' =================================================================

    Private Function CargarEmpleados(cn As NpgsqlConnection,
                                      tx As NpgsqlTransaction,
                                      periodoId As Integer,
                                      sucursalId As Integer) As DataTable
        ' Loads active employees of the period with a positive salary, optionally limited to one
        ' branch and then to the session's branch filter fragment. COALESCE supplies fixed
        ' defaults for branches without a nom_sucursal_config row. es_encargado_apertura is true
        ' when an active opening-manager record exists for the employee in their own branch.
        Dim sql = "SELECT e.id, e.nombre, e.apellido, " &
                  "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                  "e.numero_empleado, e.sueldo, COALESCE(e.tipo_pago,'') AS tipo_pago, " &
                  "e.periodo_id, e.sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
                  "COALESCE(e.puesto,'') AS puesto, e.checa, COALESCE(e.tipo_empleado_checada_id,2) AS tipo_empleado_checada_id, " &
                  "e.dia_descanso, e.hora_entrada, e.hora_salida, " &
                  "e.calcula_horas_extras, e.calcula_turnos_incompletos, " &
                  "e.solo_dias_trabajados, e.dias_trabajados_periodo, e.fecha_ingreso, e.fecha_reingreso, " &
                  "e.fecha_alta::date AS fecha_alta, " &
                  "COALESCE(c.hora_entrada, TIME '07:30:00') AS hora_entrada_sucursal, " &
                  "COALESCE(c.hora_salida, TIME '17:00:00') AS hora_salida_sucursal, " &
                  "COALESCE(c.tiempo_retardo,10) AS tiempo_retardo, " &
                  "COALESCE(c.apertura_tolerancia_min,3) AS apertura_tolerancia_min, " &
                  "COALESCE(c.entrada_valida_min,30) AS entrada_valida_min, " &
                  "COALESCE(c.abre_domingo,FALSE) AS abre_domingo, " &
                  "COALESCE(c.modo_redondeo_nomina,'TRUNCAR') AS modo_redondeo_nomina, " &
                  "COALESCE(c.decimales_nomina,0) AS decimales_nomina, " &
                  "COALESCE(c.modo_dias_nomina,'DIAS_TRABAJADOS') AS modo_dias_nomina, " &
                  "COALESCE(c.dias_minimos_asistidos_pct,75) AS dias_minimos_asistidos_pct, " &
                  "COALESCE(c.festivo_pago_doble,FALSE) AS festivo_pago_doble, " &
                  "EXISTS(SELECT 1 FROM chk_encargados_apertura ea " &
                  "WHERE ea.sucursal_id = e.sucursal_id " &
                  "       AND ea.empleado_id = e.id AND ea.activo) AS es_encargado_apertura " &
                  "FROM nom_empleados e " &
                  "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "LEFT JOIN nom_sucursal_config c ON c.sucursal_id = e.sucursal_id " &
                  "WHERE e.activo AND COALESCE(e.sueldo,0) > 0 " &
                  "AND e.periodo_id = @periodo " &
                  If(sucursalId > 0, "AND e.sucursal_id = @sucursal ", "") &
                  Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  " ORDER BY s.nombre, e.nombre, e.apellido"
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@periodo", periodoId)
            ' @sucursal is added only when the SQL includes the branch condition, so the
            ' parameters always match the query.
            If sucursalId > 0 Then cmd.Parameters.AddWithValue("@sucursal", sucursalId)
            Return NominaPos.Llenar(cmd)
        End Using
    End Function

    Private Function CargarConceptos(cn As NpgsqlConnection,
                                      tx As NpgsqlTransaction,
                                      periodoId As Integer) As DataTable
        ' The NULL and empty placeholder columns give the DataTable the columns that the
        ' per-employee loaders write later. Only the first active condition and action (orden = 1)
        ' of each rule are joined, so ReglaPermiteConcepto evaluates just that one. Concepts with
        ' no period apply to every period.
        Dim sql = "SELECT c.id, c.nombre AS descripcion, c.tipo, c.tipo_valor, c.valor, " &
                  "c.periodicidad, c.tipo_aplicacion, c.tipo_calculo, c.factor, " &
                  "c.editable_prenomina, c.removible, " &
                  "COALESCE(r.nombre, c.regla_codigo) AS regla, " &
                  "COALESCE(rc.campo,'') AS regla_campo, COALESCE(rc.operador,'') AS regla_operador, " &
                  "COALESCE(rc.valor,'') AS regla_valor, COALESCE(ra.accion,'') AS regla_accion, " &
                  "NULL::numeric AS valor_asignado, NULL::numeric AS captura_valor, " &
                  "NULL::numeric AS captura_factor, " &
                  "FALSE AS captura_aprobado, ''::text AS captura_autorizo_nota, " &
                  "''::text AS captura_autorizo_usuario, FALSE AS captura_cancelado, " &
                  "''::text AS captura_cancelado_nota, ''::text AS captura_cancelado_usuario " &
                  "FROM nom_conceptos c " &
                  "LEFT JOIN nom_reglas r ON r.id = c.regla_id " &
                  "LEFT JOIN nom_reglas_condiciones rc ON rc.regla_id = r.id AND rc.activo AND rc.orden = 1 " &
                  "LEFT JOIN nom_reglas_acciones ra ON ra.regla_id = r.id AND ra.activo AND ra.orden = 1 " &
                  "WHERE c.activo AND (c.periodo_id = @periodo OR c.periodo_id IS NULL) " &
                  "ORDER BY c.tipo, c.nombre"
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@periodo", periodoId)
            Return NominaPos.Llenar(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Resets every per-employee column to the state CargarConceptos produced. Without this, an
    ''' override or capture from a previously processed employee would remain on the row.
    ''' </summary>
    Private Sub LimpiarEstadoConcepto(concepto As DataRow)
        concepto("valor_asignado") = DBNull.Value
        concepto("captura_valor") = DBNull.Value
        concepto("captura_factor") = DBNull.Value
        concepto("captura_aprobado") = False
        concepto("captura_autorizo_nota") = ""
        concepto("captura_autorizo_usuario") = ""
        concepto("captura_cancelado") = False
        concepto("captura_cancelado_nota") = ""
        concepto("captura_cancelado_usuario") = ""
    End Sub

    ''' <summary>
    ''' Finds an active assignment whose date range overlaps the period, with open ends allowed. For
    ''' example, an assignment running from the 1st to the 15th overlaps a period from the 10th to
    ''' the 16th. When several rows match, the highest id wins.
    ''' </summary>
    Private Function ConceptoAsignadoAlEmpleado(cn As NpgsqlConnection,
                                                tx As NpgsqlTransaction,
                                                empleadoId As Integer,
                                                conceptoId As Integer,
                                                inicio As Date,
                                                fin As Date,
                                                concepto As DataRow) As Boolean
        Using cmd As New NpgsqlCommand(
            "SELECT valor_override FROM nom_empleado_conceptos " &
            "WHERE empleado_id=@e AND concepto_id=@c AND activo " &
            "AND (fecha_inicio IS NULL OR fecha_inicio <= @fin) " &
            "AND (fecha_fin IS NULL OR fecha_fin >= @inicio) " &
            "ORDER BY id DESC LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@c", conceptoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                ' Returns False without touching the row when no assignment exists.
                If Not dr.Read() Then Return False
                ' An assignment with no override still returns True. valor_asignado then stays
                ' NULL, and ValorConcepto falls back to the catalog value.
                concepto("valor_asignado") = If(dr.IsDBNull(0), DBNull.Value, CObj(dr.GetDecimal(0)))
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loads the latest active capture for this employee and concept whose dates equal the period
    ''' exactly, copying its values and approval or cancellation fields into the row.
    ''' </summary>
    Private Function CapturaConcepto(cn As NpgsqlConnection,
                                         tx As NpgsqlTransaction,
                                         empleadoId As Integer,
                                         conceptoId As Integer,
                                         inicio As Date,
                                         fin As Date,
                                         concepto As DataRow) As Boolean
        Using cmd As New NpgsqlCommand(
            "SELECT valor, factor, aprobado_regla, COALESCE(autorizo_nota,''), " &
            "COALESCE(autorizo_usuario,''), cancelado, COALESCE(cancelado_nota,''), " &
            "COALESCE(cancelado_usuario,'') " &
            "FROM nom_prenomina_capturas " &
            "WHERE empleado_id=@e AND concepto_id=@c AND fecha_inicio=@inicio " &
            "AND fecha_fin=@fin AND activo ORDER BY id DESC LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@c", conceptoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                ' Returns False without touching the row when no capture exists.
                If Not dr.Read() Then Return False
                concepto("captura_valor") = If(dr.IsDBNull(0), DBNull.Value, CObj(dr.GetDecimal(0)))
                concepto("captura_factor") = If(dr.IsDBNull(1), DBNull.Value, CObj(dr.GetDecimal(1)))
                concepto("captura_aprobado") = dr.GetBoolean(2)
                concepto("captura_autorizo_nota") = dr.GetString(3)
                concepto("captura_autorizo_usuario") = dr.GetString(4)
                ' The cancelled flag is only copied into the row. A cancelled capture still
                ' returns True.
                concepto("captura_cancelado") = dr.GetBoolean(5)
                concepto("captura_cancelado_nota") = dr.GetString(6)
                concepto("captura_cancelado_usuario") = dr.GetString(7)
                Return True
            End Using
        End Using
    End Function

    ' =================================================================
    ' FACTORIAS DE DTOs
    ' =================================================================

    Private Function DetalleDeConcepto(concepto As DataRow,
                                        origen As String,
                                        importe As Decimal,
                                        observacion As String) As PrenominaConceptoDTO
        ' NULL captures become 0, flags become "Si" or "No", and a null observation becomes "", so
        ' the DTO never carries DBNull.
        Return New PrenominaConceptoDTO With {
            .ConceptoId = CInt(concepto("id")),
            .Concepto = concepto("descripcion").ToString(),
            .Tipo = concepto("tipo").ToString(),
            .Origen = origen,
            .Regla = concepto("regla").ToString(),
            .TipoCalculo = concepto("tipo_calculo").ToString(),
            .FactorBase = ValorDecimal(concepto("factor")),
            .CapturaValor = If(IsDBNull(concepto("captura_valor")), 0D, ValorDecimal(concepto("captura_valor"))),
            .CapturaFactor = If(IsDBNull(concepto("captura_factor")), 0D, ValorDecimal(concepto("captura_factor"))),
            .Aprobado = If(ValorBooleano(concepto("captura_aprobado")), "Si", "No"),
            .EditablePrenomina = If(ValorBooleano(concepto("editable_prenomina")), "Si", "No"),
            .Removible = If(ValorBooleano(concepto("removible")), "Si", "No"),
            .Importe = importe,
            .Observacion = If(observacion, "")
        }
    End Function

    Private Function Detalle(conceptoId As Integer,
                              concepto As String,
                              tipo As String,
                              origen As String,
                              regla As String,
                              importe As Decimal,
                              observacion As String) As PrenominaConceptoDTO
        ' Builds a detail line for entries that do not come from a concept row. The DTO properties
        ' not set here keep their default values.
        Return New PrenominaConceptoDTO With {
            .ConceptoId = conceptoId,
            .Concepto = concepto,
            .Tipo = tipo,
            .Origen = origen,
            .Regla = regla,
            .Importe = importe,
            .Observacion = observacion
        }
    End Function

End Module
