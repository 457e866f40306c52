Imports Npgsql

''' <summary>La pieza que junta el horario esperado con las checadas reales. Por cada empleado y
''' por cada dia toma su horario y las checadas, y deja en una fila cuanto trabajo, en que estado
''' termina: puntual, con retardo, falta, incompleta, o un descanso trabajado. Es donde el jefe
''' revisa y corrige dia por dia.</summary>
Public Module RhJornadasPos

    ' Procesa el rango de fechas por empleado: recopila a los empleados activos que checan y,
    ' dia por dia, toma su horario y hace upsert en rh_jornadas (PK empleado_id, fecha).
    ' Una jornada ya cerrada a mano por el jefe no se toca desde aqui: lo que el humano corrigio
    ' no se le pasa por alto. Devuelve cuantas se escribieron.
    Public Function Procesar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer,
                             desde As Date, hasta As Date) As Integer
        ' The range includes both ends. A gap over 186 days is rejected, so at most 187 days are
        ' processed per call.
        If hasta < desde Then Throw New InvalidOperationException("El rango termina antes de empezar.")
        If (hasta - desde).TotalDays > 186 Then Throw New InvalidOperationException("El rango no puede pasar de 6 meses.")

        Dim empleados As New List(Of Integer)
        ' Only active employees who clock in are included. A branch of 0 means all branches, still
        ' limited by the session's branch fragment.
        Using cmd As New NpgsqlCommand(
                "SELECT id FROM nom_empleados WHERE activo AND checa AND (@suc = 0 OR sucursal_id = @suc)" &
                Sesion.FragmentoFiltroSucursales("sucursal_id") & " ORDER BY nombre", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : empleados.Add(dr.GetInt32(0)) : End While
            End Using
        End Using

        Dim escritas As Integer = 0
        For Each empId In empleados
            Dim fecha As Date = desde
            While fecha <= hasta
                Dim horario = ObtenerHorario(cn, tx, empId, fecha)
                ' Days without a shift assignment write nothing. Days already closed return False
                ' and are not counted.
                If horario.HasValue AndAlso GuardarJornada(cn, tx, empId, fecha, horario.Value) Then escritas += 1
                fecha = fecha.AddDays(1)
            End While
        Next
        Return escritas
    End Function

    ''' <summary>
    ''' All days of all employees go in one transaction. The commit comes only at the end, and an
    ''' exception leaves it uncommitted, so none of the rows are kept.
    ''' </summary>
    Public Function Procesar(sucursalId As Integer, desde As Date, hasta As Date) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim n = Procesar(cn, tx, sucursalId, desde, hasta)
                tx.Commit()
                Return n
            End Using
        End Using
    End Function

    Private Function ObtenerHorario(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    empleadoId As Integer, fecha As Date) As RhHorarioDia?
        ' DayOfWeek numbers Sunday as 0; this maps the week to Monday=1 through Sunday=7.
        Dim dia As Integer = If(fecha.DayOfWeek = DayOfWeek.Sunday, 7, CInt(fecha.DayOfWeek))
        ' When assignments overlap on the date, the one with the latest start wins, then the
        ' highest id. A NULL vigencia_hasta means open-ended. With no detail row for the weekday,
        ' the day columns come back NULL.
        Using cmd As New NpgsqlCommand("
SELECT t.id, t.tolerancia_retardo_min, t.minutos_falta,
       d.es_descanso, d.hora_entrada, d.hora_salida, d.cruza_medianoche, d.minutos_comida
FROM rh_empleado_turnos et
JOIN rh_turnos t ON t.id = et.turno_id
LEFT JOIN rh_turno_detalle d ON d.turno_id = t.id AND d.dia_semana = @dia
WHERE et.empleado_id = @emp
  AND et.vigencia_desde <= @fecha
  AND (et.vigencia_hasta IS NULL OR et.vigencia_hasta >= @fecha)
ORDER BY et.vigencia_desde DESC, et.id DESC
LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@dia", CShort(dia))
            cmd.Parameters.AddWithValue("@emp", empleadoId)
            cmd.Parameters.AddWithValue("@fecha", fecha)
            Using dr = cmd.ExecuteReader()
                ' No assignment in force on that date, so the caller skips the day.
                If Not dr.Read() Then Return Nothing
                Dim h As New RhHorarioDia
                h.TurnoId = dr.GetInt32(0)
                h.ToleranciaMin = dr.GetInt32(1)
                h.MinutosFalta = dr.GetInt32(2)
                h.EsDescanso = Not dr.IsDBNull(3) AndAlso dr.GetBoolean(3)
                h.CruzaMedianoche = Not dr.IsDBNull(6) AndAlso dr.GetBoolean(6)
                h.MinutosComida = If(dr.IsDBNull(7), 0, dr.GetInt32(7))
                If Not dr.IsDBNull(4) Then h.Entrada = dr.GetTimeSpan(4)
                If Not dr.IsDBNull(5) Then h.Salida = dr.GetTimeSpan(5)
                ' A weekday with neither entry nor exit time counts as a rest day.
                If Not h.Entrada.HasValue AndAlso Not h.Salida.HasValue Then h.EsDescanso = True
                Return h
            End Using
        End Using
    End Function

    Private Function GuardarJornada(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    empleadoId As Integer, fecha As Date, h As RhHorarioDia) As Boolean
        Using cmd As New NpgsqlCommand("SELECT cerrada FROM rh_jornadas WHERE empleado_id=@e AND fecha=@f", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@f", fecha)
            Dim c = cmd.ExecuteScalar()
            ' No row yet, or a NULL cerrada, counts as open.
            If c IsNot Nothing AndAlso Not IsDBNull(c) AndAlso CBool(c) Then Return False
        End Using

        ' Ventana para juntar las checadas del dia: 4 horas antes de la entrada y 6 despues de la
        ' salida; con nocturno la salida cae al dia siguiente. En descanso se toma el dia completo.
        Dim ini, fin As Date
        If h.EsDescanso Then
            ' The window is one day from fecha with both ends included, so a punch exactly at the
            ' end also falls in the next day's window.
            ini = fecha
            fin = fecha.AddDays(1)
            ' When the day before was a night shift crossing midnight, its window keeps its punches
            ' and the rest day starts where that window ends.
            Dim previo = ObtenerHorario(cn, tx, empleadoId, fecha.AddDays(-1))
            If previo.HasValue AndAlso Not previo.Value.EsDescanso AndAlso previo.Value.CruzaMedianoche AndAlso previo.Value.Salida.HasValue Then
                Dim finPrevio = fecha.AddDays(-1).Add(previo.Value.Salida.Value).AddDays(1).AddHours(6)
                If finPrevio > ini Then ini = finPrevio
            End If
        Else
            ' For a 09:00–18:00 shift the window runs from 05:00 to midnight. For 22:00–06:00
            ' crossing midnight it runs from 18:00 to 12:00 the next day.
            ini = fecha.Add(h.Entrada.Value).AddHours(-4)
            Dim salidaDia = fecha.Add(h.Salida.Value)
            If h.CruzaMedianoche Then salidaDia = salidaDia.AddDays(1)
            fin = salidaDia.AddHours(6)
        End If

        Dim checadas As New List(Of Date)
        Using cmd As New NpgsqlCommand("SELECT fecha_hora FROM chk_checadas WHERE empleado_id=@e AND fecha_hora >= @ini AND fecha_hora <= @fin ORDER BY fecha_hora", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@ini", ini)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : checadas.Add(dr.GetDateTime(0)) : End While
            End Using
        End Using

        Dim entradaReal As Date? = Nothing
        Dim salidaReal As Date? = Nothing
        Dim estado As String
        Dim minutosTrabajados As Integer = 0
        Dim minutosRetardo As Integer = 0
        Dim minutosExtra As Integer = 0

        If h.EsDescanso Then
            ' Any punch on a rest day marks it as worked. The time runs from first to last punch,
            ' with no meal deduction, lateness or overtime.
            estado = If(checadas.Count > 0, "DESCANSO_LABORADO", "DESCANSO")
            If checadas.Count > 1 Then
                entradaReal = checadas.First() : salidaReal = checadas.Last()
                minutosTrabajados = CInt((salidaReal.Value - entradaReal.Value).TotalMinutes)
            ElseIf checadas.Count = 1 Then
                entradaReal = checadas.First()
            End If
        ElseIf checadas.Count = 0 Then
            ' No punches on a holiday is a rest day; otherwise it is an absence.
            estado = If(EsDiaFestivo(cn, tx, fecha), "DESCANSO", "FALTA")
        ElseIf checadas.Count = 1 Then
            ' Una sola checada deja entrada pero no salida: no se inventa el tiempo trabajado.
            estado = "INCOMPLETA"
            entradaReal = checadas.First()
        Else
            ' Only the first and last punch count; punches in between are ignored. Example: 08:58
            ' to 18:10 with 60 meal minutes gives 552 − 60 = 492.
            entradaReal = checadas.First() : salidaReal = checadas.Last()
            minutosTrabajados = CInt((salidaReal.Value - entradaReal.Value).TotalMinutes) - h.MinutosComida
            If minutosTrabajados < 0 Then minutosTrabajados = 0

            Dim entradaProg = fecha.Add(h.Entrada.Value)
            ' This is negative when the employee is early, which counts as on time. With tolerance
            ' 10 and minutos_falta 30 against a 09:00 start, 09:10 is OK, 09:25 is RETARDO with 25
            ' minutes, and 09:31 is FALTA and still keeps its 31 minutes.
            Dim retardo = CInt((entradaReal.Value - entradaProg).TotalMinutes)
            If retardo <= h.ToleranciaMin Then
                estado = "OK"
            ElseIf retardo <= h.MinutosFalta Then
                estado = "RETARDO" : minutosRetardo = retardo
            Else
                estado = "FALTA" : minutosRetardo = retardo
            End If

            ' Si siguio checando despues de la hora de salida, ese tiempo es extra.
            Dim salidaProg = fecha.Add(h.Salida.Value)
            If h.CruzaMedianoche Then salidaProg = salidaProg.AddDays(1)
            ' Measured from the programmed exit, whatever time the day started. Leaving early
            ' gives zero, not a negative.
            Dim extra = CInt((salidaReal.Value - salidaProg).TotalMinutes)
            If extra > 0 Then minutosExtra = extra
        End If

        ' Observaciones and cerrada are not in the update list, so re-processing keeps a
        ' supervisor's notes while replacing the computed fields.
        Using cmd As New NpgsqlCommand("
INSERT INTO rh_jornadas (empleado_id, fecha, turno_id, entrada_real, salida_real,
                         minutos_trabajados, minutos_retardo, minutos_extra, estado, recalculada_at)
VALUES (@e,@f,@t,@ent,@sal,@trab,@ret,@ext,@est,CURRENT_TIMESTAMP)
ON CONFLICT (empleado_id, fecha) DO UPDATE SET
    turno_id = EXCLUDED.turno_id, entrada_real = EXCLUDED.entrada_real,
    salida_real = EXCLUDED.salida_real, minutos_trabajados = EXCLUDED.minutos_trabajados,
    minutos_retardo = EXCLUDED.minutos_retardo, minutos_extra = EXCLUDED.minutos_extra,
    estado = EXCLUDED.estado, recalculada_at = CURRENT_TIMESTAMP", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@f", fecha)
            cmd.Parameters.AddWithValue("@t", h.TurnoId)
            ' The type is fixed so that a NULL time still goes in as a timestamp.
            cmd.Parameters.Add("@ent", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = If(entradaReal.HasValue, CType(entradaReal.Value, Object), DBNull.Value)
            cmd.Parameters.Add("@sal", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = If(salidaReal.HasValue, CType(salidaReal.Value, Object), DBNull.Value)
            cmd.Parameters.AddWithValue("@trab", minutosTrabajados)
            cmd.Parameters.AddWithValue("@ret", minutosRetardo)
            cmd.Parameters.AddWithValue("@ext", minutosExtra)
            cmd.Parameters.AddWithValue("@est", estado)
            cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function

    Private Function EsDiaFestivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, fecha As Date) As Boolean
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM nom_dias_festivos WHERE fecha=@f)", cn)
            cmd.Transaction = tx
            ' Only the date part is compared.
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' A zero branch or employee, or an empty or null estado, means no filter on that field. Both
    ''' dates are included. estado must match exactly, and states are written in uppercase.
    ''' </summary>
    Public Function ObtenerJornadas(sucursalId As Integer, empleadoId As Integer,
                                    desde As Date, hasta As Date, estado As String) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT j.id, j.empleado_id,
       TRIM(e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       TO_CHAR(j.fecha,'DD/MM/YYYY') AS fecha_texto, j.fecha,
       COALESCE(t.clave,'') AS turno,
       TO_CHAR(j.entrada_real,'HH24:MI') AS entrada,
       TO_CHAR(j.salida_real,'HH24:MI') AS salida,
       j.minutos_trabajados, j.minutos_retardo, j.minutos_extra,
       j.estado, j.cerrada, COALESCE(j.observaciones,'') AS observaciones
FROM rh_jornadas j
JOIN nom_empleados e ON e.id = j.empleado_id
LEFT JOIN rh_turnos t ON t.id = j.turno_id
WHERE j.fecha BETWEEN @d1 AND @d2
  AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
  AND (@emp = 0 OR j.empleado_id = @emp)
  AND (@est = '' OR j.estado = @est)
ORDER BY j.fecha DESC, empleado", cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.SelectCommand.Parameters.AddWithValue("@emp", empleadoId)
                da.SelectCommand.Parameters.AddWithValue("@est", If(estado, ""))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>El jefe ajusta una jornada a mano: le pone entrada y salida, dice que estado tuvo y por
    ''' que cambio; la jornada queda cerrada con el motivo --que es lo que la explica despues. El
    ''' tiempo trabajado se recalcula con los valores que se capturaron. El estado se valida contra
    ''' los conocidos: no se inventa un estado que el reporte no sepa leer.</summary>
    Public Sub CorregirJornada(jornadaId As Integer, entrada As Date?, salida As Date?,
                               estado As String, motivo As String)
        If String.IsNullOrWhiteSpace(motivo) _
                Then Throw New InvalidOperationException("Escribe por que se corrige la jornada: es lo que la explica cuando alguien la revise despues.")
        ' The state is trimmed and uppercased before the check and stored the same way. A null
        ' state fails as an empty one.
        If Not {"OK", "RETARDO", "FALTA", "INCOMPLETA", "DESCANSO", "DESCANSO_LABORADO"}.
                Contains((If(estado, "")).Trim().ToUpperInvariant()) _
                Then Throw New InvalidOperationException("Estado de jornada desconocido: " & estado & ".")
        ' This is only checked when both times are given.
        If entrada.HasValue AndAlso salida.HasValue AndAlso salida.Value < entrada.Value _
                Then Throw New InvalidOperationException("La salida es anterior a la entrada.")

        ' No meal deduction is applied here, and the value is zero when either time is missing.
        ' Example: 09:00 to 17:30 stores 510. Retardo and extra keep their previous values.
        Dim minutosTrabajados As Integer = 0
        If entrada.HasValue AndAlso salida.HasValue Then
            minutosTrabajados = CInt((salida.Value - entrada.Value).TotalMinutes)
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Closing the day makes Procesar skip it from now on.
            Using cmd As New NpgsqlCommand("
UPDATE rh_jornadas
SET entrada_real=@ent, salida_real=@sal, minutos_trabajados=@min, estado=@est,
    observaciones=@obs, cerrada=true, recalculada_at=CURRENT_TIMESTAMP
WHERE id=@id", cn)
                cmd.Parameters.Add("@ent", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = If(entrada.HasValue, CType(entrada.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@sal", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = If(salida.HasValue, CType(salida.Value, Object), DBNull.Value)
                cmd.Parameters.AddWithValue("@min", minutosTrabajados)
                cmd.Parameters.AddWithValue("@est", estado.Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@obs", motivo.Trim())
                cmd.Parameters.AddWithValue("@id", jornadaId)
                ' Zero rows means the id does not exist, and nothing was changed.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("No se encontro la jornada.")
            End Using
        End Using
    End Sub

    ''' <summary>Conteo de jornadas por estado en un rango: cuantos dias fueron OK, cuantos retardos,
    ''' cuantas faltas, y el tiempo de retardo y extra que hubo en total. Es la foto rapida antes de
    ''' entrar a detalle empleado por empleado.</summary>
    Public Function ObtenerResumen(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Uses the same date and branch filters as the listing. There is one row per state,
            ' largest count first.
            Using da As New NpgsqlDataAdapter("
SELECT j.estado, COUNT(*) AS dias,
       COALESCE(SUM(j.minutos_retardo),0) AS minutos_retardo,
       COALESCE(SUM(j.minutos_extra),0) AS minutos_extra
FROM rh_jornadas j
JOIN nom_empleados e ON e.id = j.empleado_id
WHERE j.fecha BETWEEN @d1 AND @d2 AND (@suc = 0 OR e.sucursal_id = @suc)" &
Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
GROUP BY j.estado ORDER BY COUNT(*) DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
