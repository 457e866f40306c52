' Stores work shifts in PostgreSQL through Npgsql: a catalog of shift headers with lateness and
' absence thresholds in minutes, a seven-day schedule per shift, and dated assignments of shifts
' to employees. Every method opens its own connection from Conexion.ObtenerConexion, and only
' AsignarTurno wraps its steps in a transaction. Read methods return DataTables, and write methods
' check their input first, throwing InvalidOperationException with a message for the user. An
' assignment counts as current in all queries when vigencia_desde is on or before CURRENT_DATE and
' vigencia_hasta is null or on or after it.
Imports Npgsql

Public Class RhTurnoDTO
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Nombre As String
    ''' <summary>
    ''' GuardarTurno keeps this within 0 to 240 and no greater than MinutosFalta; its error message
    ''' places lateness between the two values, e.g. 10 and 30.
    ''' </summary>
    Public Property ToleranciaRetardoMin As Integer = 10
    ' minutos para contar FALTA.
    Public Property MinutosFalta As Integer = 30
    Public Property DescuentaComida As Boolean
    Public Property Activo As Boolean = True
End Class

''' <summary>Un dia de la semana del turno: descanso o franja de entrada/salida.</summary>
Public Class RhTurnoDiaDTO
    Public Property TurnoId As Integer
    ' 1 = lunes ... 7 = domingo.
    Public Property DiaSemana As Integer
    Public Property EsDescanso As Boolean
    Public Property HoraEntrada As TimeSpan?
    Public Property HoraSalida As TimeSpan?
    ''' <summary>
    ''' When true, GuardarDia accepts an exit time at or before the entry time; it is stored false
    ''' on rest days.
    ''' </summary>
    Public Property CruzaMedianoche As Boolean
    ''' <summary>
    ''' Checked to 0 to 480 only for working days; rest days are always stored with 0.
    ''' </summary>
    Public Property MinutosComida As Integer
End Class

''' <summary>Turnos del empleado y su CATALOGO. Aqui se editan los horarios, se crean turnos
''' y se les asignan los empleados con su vigencia.</summary>
Public Module RhTurnosPos

    ''' <summary>
    ''' Index 0 is Monday, so DiaSemana n maps to NombresDia(n - 1), the same names the SQL CASE in
    ''' ObtenerDetalleTurno produces.
    ''' </summary>
    Public ReadOnly NombresDia() As String = {"Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado", "Domingo"}

    ' ================= catalogo de turnos =================

    Public Function ObtenerTurnos(soloActivos As Boolean) As DataTable
        ' dias_laborales counts only stored non-rest rows of the schedule, so days with no row
        ' count as rest, matching ObtenerDetalleTurno; empleados counts assignments current today.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT t.id, t.clave, t.nombre, t.tolerancia_retardo_min, t.minutos_falta,
       t.descuenta_comida, t.activo,
       (SELECT COUNT(*) FROM rh_turno_detalle d WHERE d.turno_id = t.id AND NOT d.es_descanso) AS dias_laborales,
       (SELECT COUNT(*) FROM rh_empleado_turnos et WHERE et.turno_id = t.id
          AND et.vigencia_desde <= CURRENT_DATE
          AND (et.vigencia_hasta IS NULL OR et.vigencia_hasta >= CURRENT_DATE)) AS empleados
FROM rh_turnos t
WHERE (@todos OR t.activo)
ORDER BY t.activo DESC, t.clave", cn)
                da.SelectCommand.Parameters.AddWithValue("@todos", Not soloActivos)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function GuardarTurno(t As RhTurnoDTO) As Integer
        ' All validation runs before any database access, so a rejected DTO opens no connection.
        If String.IsNullOrWhiteSpace(t.Clave) Then Throw New InvalidOperationException("La clave del turno es obligatoria.")
        If String.IsNullOrWhiteSpace(t.Nombre) Then Throw New InvalidOperationException("El nombre del turno es obligatorio.")
        If t.ToleranciaRetardoMin < 0 OrElse t.ToleranciaRetardoMin > 240 Then Throw New InvalidOperationException("La tolerancia va de 0 a 240 minutos.")
        If t.MinutosFalta < 0 OrElse t.MinutosFalta > 480 Then Throw New InvalidOperationException("Los minutos para contar falta van de 0 a 480.")
        ' Example: tolerance 10 and absence 30 pass; tolerance 10 and absence 5 are rejected here.
        If t.MinutosFalta < t.ToleranciaRetardoMin Then Throw New InvalidOperationException("Los minutos para contar falta no pueden ser menos que la tolerancia: entre los dos numeros es donde vive el RETARDO.")
        ' Normalizing before the duplicate check makes " mat" and "MAT" the same key, and the
        ' normalized value is what gets stored.
        Dim clave = t.Clave.Trim().ToUpperInvariant()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' id<>@id leaves out the shift's own row on update, so re-saving a shift with its
            ' unchanged key does not count as a duplicate.
            Using chk As New NpgsqlCommand("SELECT COUNT(*) FROM rh_turnos WHERE clave=@c AND id<>@id", cn)
                chk.Parameters.AddWithValue("@c", clave)
                chk.Parameters.AddWithValue("@id", t.Id)
                If Convert.ToInt32(chk.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("Ya existe un turno con la clave " & clave & ".")
            End Using
            ' Id greater than 0 selects UPDATE; zero or negative selects INSERT, which returns the
            ' new id through RETURNING.
            Dim sql = If(t.Id > 0,
                "UPDATE rh_turnos SET clave=@c, nombre=@n, tolerancia_retardo_min=@tol, minutos_falta=@fal, descuenta_comida=@com, activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id",
                "INSERT INTO rh_turnos (clave, nombre, tolerancia_retardo_min, minutos_falta, descuenta_comida, activo) VALUES (@c,@n,@tol,@fal,@com,@a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@c", clave)
                cmd.Parameters.AddWithValue("@n", t.Nombre.Trim())
                cmd.Parameters.AddWithValue("@tol", t.ToleranciaRetardoMin)
                cmd.Parameters.AddWithValue("@fal", t.MinutosFalta)
                cmd.Parameters.AddWithValue("@com", t.DescuentaComida)
                cmd.Parameters.AddWithValue("@a", t.Activo)
                If t.Id > 0 Then
                    ' @id is added only for the UPDATE because the INSERT text does not reference
                    ' it.
                    cmd.Parameters.AddWithValue("@id", t.Id)
                    cmd.ExecuteNonQuery()
                    ' Returns the given Id whether or not a row matched it.
                    Return t.Id
                Else
                    ' ExecuteScalar reads the single value produced by RETURNING id.
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Changes only the flag: existing assignments keep their dates, while AsignarTurno rejects new
    ''' assignments to an inactive shift.
    ''' </summary>
    Public Sub CambiarActivoTurno(id As Integer, activo As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE rh_turnos SET activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ================= la semana del turno =================

    Public Function ObtenerDetalleTurno(turnoId As Integer) As DataTable
        ' generate_series(1,7) left-joined to the schedule yields exactly seven rows; a day with
        ' no stored row shows as rest with null hours, cruza false and comida 0. Example horario:
        ' entry 22:00, exit 06:00 with cruza gives "22:00 a 06:00 (+1 dia)".
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT g.dia AS dia_semana,
       CASE g.dia WHEN 1 THEN 'Lunes' WHEN 2 THEN 'Martes' WHEN 3 THEN 'Miercoles'
                  WHEN 4 THEN 'Jueves' WHEN 5 THEN 'Viernes' WHEN 6 THEN 'Sabado'
                  ELSE 'Domingo' END AS dia,
       COALESCE(d.es_descanso, true) AS es_descanso,
       d.hora_entrada, d.hora_salida,
       COALESCE(d.cruza_medianoche, false) AS cruza_medianoche,
       COALESCE(d.minutos_comida, 0) AS minutos_comida,
       CASE WHEN COALESCE(d.es_descanso, true) THEN 'Descanso'
            ELSE TO_CHAR(d.hora_entrada,'HH24:MI') || ' a ' || TO_CHAR(d.hora_salida,'HH24:MI')
                 || CASE WHEN d.cruza_medianoche THEN ' (+1 dia)' ELSE '' END END AS horario
FROM generate_series(1,7) AS g(dia)
LEFT JOIN rh_turno_detalle d ON d.turno_id = @t AND d.dia_semana = g.dia
ORDER BY g.dia", cn)
                da.SelectCommand.Parameters.AddWithValue("@t", turnoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Guarda un dia del turno. Si el dia es descanso, hora_entrada y hora_salida
    ' se guardan NULL aunque vengan valores (se puede marcar descanso y aun asi capturaron
    ' horas).
    Public Sub GuardarDia(d As RhTurnoDiaDTO)
        ' Checks run before connecting; hours and meal minutes are validated only for working
        ' days.
        If d.TurnoId <= 0 Then Throw New InvalidOperationException("Elige el turno.")
        If d.DiaSemana < 1 OrElse d.DiaSemana > 7 Then Throw New InvalidOperationException("El dia de la semana va de 1 (lunes) a 7 (domingo).")
        If Not d.EsDescanso Then
            If Not d.HoraEntrada.HasValue OrElse Not d.HoraSalida.HasValue Then
                Throw New InvalidOperationException("Un dia que no es descanso necesita hora de entrada y de salida.")
            End If
            ' Example: 22:00 to 06:00, or 08:00 to 08:00, is rejected unless CruzaMedianoche is
            ' set.
            If d.HoraSalida.Value <= d.HoraEntrada.Value AndAlso Not d.CruzaMedianoche Then
                Throw New InvalidOperationException("La salida es anterior o igual a la entrada. Si es un turno nocturno, marca 'cruza la medianoche'.")
            End If
            If d.MinutosComida < 0 OrElse d.MinutosComida > 480 Then Throw New InvalidOperationException("Los minutos de comida van de 0 a 480.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Upsert on (turno_id, dia_semana): saving the same day again overwrites it, and
            ' PostgreSQL requires a unique constraint on those columns for ON CONFLICT to work.
            Using cmd As New NpgsqlCommand("
INSERT INTO rh_turno_detalle (turno_id, dia_semana, es_descanso, hora_entrada, hora_salida, cruza_medianoche, minutos_comida)
VALUES (@t, @d, @desc, @ent, @sal, @cruza, @com)
ON CONFLICT (turno_id, dia_semana) DO UPDATE SET
    es_descanso = EXCLUDED.es_descanso, hora_entrada = EXCLUDED.hora_entrada,
    hora_salida = EXCLUDED.hora_salida, cruza_medianoche = EXCLUDED.cruza_medianoche,
    minutos_comida = EXCLUDED.minutos_comida", cn)
                cmd.Parameters.AddWithValue("@t", d.TurnoId)
                ' CShort makes AddWithValue send a 16-bit integer.
                cmd.Parameters.AddWithValue("@d", CShort(d.DiaSemana))
                cmd.Parameters.AddWithValue("@desc", d.EsDescanso)
                ' The type is given explicitly because DBNull carries none; CObj lets both
                ' branches of If share the Object type.
                cmd.Parameters.Add("@ent", NpgsqlTypes.NpgsqlDbType.Time).Value = If(d.EsDescanso OrElse Not d.HoraEntrada.HasValue, DBNull.Value, CObj(d.HoraEntrada.Value))
                cmd.Parameters.Add("@sal", NpgsqlTypes.NpgsqlDbType.Time).Value = If(d.EsDescanso OrElse Not d.HoraSalida.HasValue, DBNull.Value, CObj(d.HoraSalida.Value))
                ' A rest day is always stored as not crossing midnight, whatever the DTO says.
                cmd.Parameters.AddWithValue("@cruza", d.CruzaMedianoche AndAlso Not d.EsDescanso)
                cmd.Parameters.AddWithValue("@com", If(d.EsDescanso, 0, d.MinutosComida))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ================= asignar turno a un empleado =================

    Public Function ObtenerAsignaciones(empleadoId As Integer) As DataTable
        ' Returns every assignment of the employee, newest start first; dates come both as
        ' dd/mm/yyyy text and as raw values, an open end shows as "(vigente)", and vigente uses
        ' the same today test as the rest of the module.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT et.id, et.turno_id, t.clave, t.nombre AS turno,
       TO_CHAR(et.vigencia_desde,'DD/MM/YYYY') AS desde,
       COALESCE(TO_CHAR(et.vigencia_hasta,'DD/MM/YYYY'),'(vigente)') AS hasta,
       et.vigencia_desde, et.vigencia_hasta,
       (et.vigencia_desde <= CURRENT_DATE AND (et.vigencia_hasta IS NULL OR et.vigencia_hasta >= CURRENT_DATE)) AS vigente
FROM rh_empleado_turnos et
JOIN rh_turnos t ON t.id = et.turno_id
WHERE et.empleado_id = @e
ORDER BY et.vigencia_desde DESC, et.id DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empleadoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Asigna un turno a partir de DESDE: el turno anterior (que todavia no habia vencido)
    ' termina la vispera de DESDE, asi no hay dos turnos que le apliquen a un mismo dia,
    ' y el historial queda contiguo.
    Public Function AsignarTurno(empleadoId As Integer, turnoId As Integer, desde As Date) As Integer
        If empleadoId <= 0 Then Throw New InvalidOperationException("Elige el empleado.")
        If turnoId <= 0 Then Throw New InvalidOperationException("Elige el turno.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' All five steps share one transaction; if any throws, disposing the transaction
            ' without Commit rolls back the closing and deleting already done.
            Using tx = cn.BeginTransaction()
                Using chk As New NpgsqlCommand("SELECT activo FROM rh_turnos WHERE id=@t", cn)
                    chk.Transaction = tx
                    chk.Parameters.AddWithValue("@t", turnoId)
                    Dim activo = chk.ExecuteScalar()
                    ' ExecuteScalar returns Nothing when no row has that id.
                    If activo Is Nothing OrElse IsDBNull(activo) Then Throw New InvalidOperationException("El turno no existe.")
                    If Not Convert.ToBoolean(activo) Then Throw New InvalidOperationException("Ese turno esta desactivado; no se puede asignar.")
                End Using
                ' Closes only assignments that started before desde and are still open on it.
                ' Example: open assignment from day 1, desde day 15, so it now ends on day 14.
                ' Rows starting on or after desde are left to the next steps.
                Using cierra As New NpgsqlCommand("
UPDATE rh_empleado_turnos SET vigencia_hasta = @desde - INTERVAL '1 day'
WHERE empleado_id = @e
  AND (vigencia_hasta IS NULL OR vigencia_hasta >= @desde)
  AND vigencia_desde < @desde", cn)
                    cierra.Transaction = tx
                    cierra.Parameters.AddWithValue("@e", empleadoId)
                    cierra.Parameters.AddWithValue("@desde", desde)
                    cierra.ExecuteNonQuery()
                End Using
                ' An assignment starting exactly on desde is replaced by the new one rather than
                ' kept alongside it.
                Using borra As New NpgsqlCommand("DELETE FROM rh_empleado_turnos WHERE empleado_id=@e AND vigencia_desde=@desde", cn)
                    borra.Transaction = tx
                    borra.Parameters.AddWithValue("@e", empleadoId)
                    borra.Parameters.AddWithValue("@desde", desde)
                    borra.ExecuteNonQuery()
                End Using
                Dim nuevo As Integer
                ' If an assignment is already scheduled after desde, the new one ends the day
                ' before it starts.
                Using ins As New NpgsqlCommand("
INSERT INTO rh_empleado_turnos (empleado_id, turno_id, vigencia_desde, vigencia_hasta) VALUES (@e,@t,@desde,
    (SELECT MIN(vigencia_desde) - 1 FROM rh_empleado_turnos WHERE empleado_id = @e AND vigencia_desde > @desde)) RETURNING id", cn)
                    ' With no later assignment the subquery's MIN is null, so the new row is
                    ' open-ended; in PostgreSQL a date minus 1 is the previous day.
                    ins.Transaction = tx
                    ins.Parameters.AddWithValue("@e", empleadoId)
                    ins.Parameters.AddWithValue("@t", turnoId)
                    ins.Parameters.AddWithValue("@desde", desde)
                    nuevo = Convert.ToInt32(ins.ExecuteScalar())
                End Using
                ' Commit is reached only after the insert has returned its id.
                tx.Commit()
                Return nuevo
            End Using
        End Using
    End Function

    Public Sub QuitarAsignacion(asignacionId As Integer)
        ' Deletes one row by id; the preceding assignment keeps the end date it already had.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM rh_empleado_turnos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", asignacionId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Resumen operativo: empleados activos checadores con su turno vigente HOY ("sin turno"
    ' si no tiene asignacion). Filtro por sucursal opcional.
    Public Function ObtenerEmpleadosConTurno(sucursalId As Integer) As DataTable
        ' Only employees with activo and checa true are listed; the left joins keep those with no
        ' current assignment, giving turno "(sin turno)" and sin_turno true.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The employee label is trimmed, so with numero_empleado null it reads "- name
            ' surname"; a null nombre makes the whole label null. sucursalId 0 means any branch,
            ' and the text from Sesion.FragmentoFiltroSucursales is appended to the WHERE clause
            ' on e.sucursal_id.
            Using da As New NpgsqlDataAdapter("
SELECT e.id, TRIM(COALESCE(e.numero_empleado,'') || ' - ' || e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       COALESCE(t.clave || ' - ' || t.nombre, '(sin turno)') AS turno,
       (t.id IS NULL) AS sin_turno
FROM nom_empleados e
LEFT JOIN rh_empleado_turnos et ON et.empleado_id = e.id
     AND et.vigencia_desde <= CURRENT_DATE
     AND (et.vigencia_hasta IS NULL OR et.vigencia_hasta >= CURRENT_DATE)
LEFT JOIN rh_turnos t ON t.id = et.turno_id
WHERE e.activo AND e.checa AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
ORDER BY e.nombre, e.apellido", cn)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
