''' <summary>
''' Builds the payroll, attendance, clock, loan and employee-catalog reports. Each public function
''' opens its own connection, runs parameterized PostgreSQL queries and returns a DataTable, a list
''' of day DTOs, a receipt DTO or PDF bytes. The attendance reports share CargarMarcas, which
''' reduces each employee-day to its first and last punch, and they share the holiday lookup. They
''' grade the first punch against entry time plus delay minutes plus valid-entry minutes, and treat
''' a later punch only as an exit. PrestamosPorEmpleado reads loans and their movements in employee
''' order, and ArmarPrestamosPorEmpleado walks that order to emit employee, loan, movement, subtotal
''' and total rows. The catalog reports share FiltroEmpleadosGeneral, which returns WHERE text and
''' also adds its parameters to the command it receives, and most queries append the session's
''' branch fragment from Sesion.
''' </summary>
Public Module NominaReportesPos

    ''' <summary>
    ''' WHERE clause for the employee-concept subquery of ReporteEmpleadosGeneral. It keeps
    ''' assignments whose assignment row and concept are both active, with NULL counted as active,
    ''' and whose start and end dates enclose today; a NULL date leaves that side open. It begins
    ''' with WHERE and ends with a space, so it must be the first condition of its query and can be
    ''' followed directly by GROUP BY. ReporteEmpleadosConceptos repeats the same conditions inline
    ''' as AND terms because its WHERE is already open.
    ''' </summary>
    Private Const FiltroConceptosVigentes As String = " WHERE COALESCE(ec.activo,TRUE) AND COALESCE(c.activo,TRUE) AND (ec.fecha_inicio IS NULL OR ec.fecha_inicio <= CURRENT_DATE) AND (ec.fecha_fin IS NULL OR ec.fecha_fin >= CURRENT_DATE) "

    ''' <summary>Reporte de asistencia por empleado y rango de fechas: dia a dia, con estado
    ''' (asistencia / retardo / falta / justificada / festivo / descanso / pendiente) derivado
    ''' de las checadas cruzadas contra la jornada efectiva (horario propio o el de la
    ''' sucursal), las justificaciones y los dias festivos.</summary>
    Public Function ReporteAsistencia(desde As Date, hasta As Date, Optional empleadoId As Integer = 0,
                                      Optional sucursalId As Integer = 0,
                                      Optional soloIncidencias As Boolean = False) As List(Of DiaAsistenciaDTO)
        ' Caps the range at 400 days: a span of exactly 400 days passes and 401 throws. An
        ' inverted range gives negative TotalDays and passes the check, but then produces no days,
        ' because the day loop starts after its end.
        If (hasta - desde).TotalDays > 400 Then Throw New ArgumentException("El reporte de asistencia se limita a un rango de un anio.")
        Dim lista As New List(Of DiaAsistenciaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Employees are loaded first because their ids feed every later query. Returning on
            ' zero rows avoids building an empty IN () list, which PostgreSQL rejects.
            Dim empleados = CargarEmpleadosAsistencia(cn, empleadoId, sucursalId)
            If empleados.Rows.Count = 0 Then Return lista
            ' Comma-joined integer ids: ids 12, 15 and 40 give "12,15,40". CargarMarcas and
            ' CargarJustificacionesRango splice this text into their IN lists.
            Dim ids = String.Join(",", empleados.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))))
            Dim marcas = CargarMarcas(cn, ids, desde, hasta)
            Dim justif = CargarJustificacionesRango(cn, ids, desde, hasta)
            ' One holiday lookup keyed by date serves every employee, so a holiday applies
            ' whatever the employee's branch is.
            Dim festivos = DiasFestivosPos.CargarFestivos(cn, Nothing, desde, hasta)

            For Each r As DataRow In empleados.Rows
                Dim empId = CInt(r("id"))
                ' A NULL rest day becomes 0, which is Sunday in DayOfWeek numbering, so such an
                ' employee is reported as resting on Sundays. A value outside 0 to 6 matches no
                ' weekday, and that employee then gets no rest day at all.
                Dim descanso = If(IsDBNull(r("dia_descanso")), 0, Convert.ToInt32(r("dia_descanso")))
                ' This value cannot be DBNull, because the query falls back to the branch entry
                ' time and then to 07:30.
                Dim entrada = CType(r("hora_entrada_efectiva"), TimeSpan)
                Dim retardo = Convert.ToInt32(r("tiempo_retardo"))
                ' Negative valid-entry minutes are clamped to 0, so the entry limit never falls
                ' before the delay limit. The delay minutes are used as read.
                Dim limite = Math.Max(0, Convert.ToInt32(r("entrada_valida_min")))

                ' f walks day by day from desde to hasta inclusive and doubles as the dictionary
                ' key date. The loaded keys are plain dates, so desde is expected to carry no time
                ' of day.
                Dim f As Date = desde
                While f <= hasta
                    Dim d As New DiaAsistenciaDTO With {
                        .Fecha = f, .EmpleadoId = empId,
                        .Empleado = r("empleado").ToString(), .Numero = r("numero_empleado").ToString(),
                        .Sucursal = r("sucursal").ToString()}
                    ' This (employee, date) tuple has the same shape as the keys built by
                    ' CargarMarcas and CargarJustificacionesRango, which is what lets the lookups
                    ' below match.
                    Dim clave = (empId, f)

                    ' The order of these branches sets precedence: rest day beats punches, punches
                    ' beat justifications, justifications beat holidays, holidays beat future
                    ' days, and only what is left is FALTA. An employee who punches on the rest
                    ' day is therefore shown as DESCANSO, with no times.
                    If CInt(f.DayOfWeek) = descanso Then
                        d.Estado = "DESCANSO"
                    ElseIf marcas.ContainsKey(clave) Then
                        Dim m = marcas(clave)
                        ' Worked thresholds: entry 07:30 with 10 delay minutes and 30 valid-entry
                        ' minutes gives a delay limit of 07:40 and an entry limit of 08:10. A
                        ' first punch at 07:35 is ASISTENCIA and one at 07:52 is RETARDO. A first
                        ' punch at 08:20 is not accepted as an entry, so the day is SIN_ENTRADA.
                        Dim limiteRetardo = entrada.Add(TimeSpan.FromMinutes(retardo))
                        Dim limiteEntrada = limiteRetardo.Add(TimeSpan.FromMinutes(limite))
                        ' Item1 is the day's earliest punch and Item2 the latest, so a lone punch
                        ' fills both. At 07:35 it counts as entry but not as exit (it is not after
                        ' 08:10), so no hours are computed. At 16:00 it counts only as exit, and
                        ' the day becomes SIN_ENTRADA with a Salida shown.
                        Dim teChecoEntrada = m.Item1 <= limiteEntrada
                        Dim teChecoSalida = m.Item2 > limiteEntrada
                        If teChecoEntrada Then d.Entrada = m.Item1.ToString("hh\:mm")
                        If teChecoSalida Then d.Salida = m.Item2.ToString("hh\:mm")
                        ' Horas trabajadas solo con salida valida (posterior a la entrada)
                        If teChecoEntrada Then
                            If teChecoSalida AndAlso m.Item2 > m.Item1 Then
                                ' Hours are computed only when both ends qualify and the exit is
                                ' after the entry, then rounded to two decimals: 07:35 to 17:05
                                ' gives 9.5.
                                d.HorasTrabajadas = Math.Round(CDec((m.Item2 - m.Item1).TotalHours), 2)
                            End If
                        End If
                        If Not teChecoEntrada Then
                            d.Estado = "SIN_ENTRADA"
                        ElseIf m.Item1 > limiteRetardo Then
                            d.Estado = "RETARDO"
                            ' Lateness is measured from the delay limit, not from the scheduled
                            ' entry: a 07:52 punch against a 07:40 limit gives 12 minutes. CInt
                            ' rounds half to even, so 12.5 minutes becomes 12 and 12 minutes 40
                            ' seconds becomes 13. ReporteAsistenciaEmpleado measures from the
                            ' scheduled entry instead.
                            d.MinutosRetardo = CInt((m.Item1 - limiteRetardo).TotalMinutes)
                        Else
                            d.Estado = "ASISTENCIA"
                        End If
                        ' Checo a pesar de que el dia estaba marcado como festivo:
                        ' no se deja oculto, se registra como asistencia + festivo.
                        If festivos.ContainsKey(f) Then d.Observacion = "Festivo trabajado: " & festivos(f)
                    ElseIf justif.ContainsKey(clave) Then
                        ' Justifications are consulted only when the day has no punches, so a
                        ' justified day with punches keeps its punch-based state.
                        d.Estado = "JUSTIFICADA"
                        d.Observacion = justif(clave)
                    ElseIf festivos.ContainsKey(f) Then
                        ' Reached only without punches and without a justification, so a justified
                        ' holiday shows JUSTIFICADA.
                        d.Estado = "FESTIVO"
                        d.Observacion = festivos(f)
                    ElseIf f > Date.Today Then
                        ' Days after the machine's local today with nothing recorded are PENDIENTE
                        ' instead of FALTA. Today itself without punches is already FALTA.
                        d.Estado = "PENDIENTE"
                    Else
                        d.Estado = "FALTA"
                    End If
                    ' The incidence states are FALTA, RETARDO, JUSTIFICADA and SIN_ENTRADA. With
                    ' soloIncidencias, ASISTENCIA, DESCANSO, FESTIVO and PENDIENTE days are left
                    ' out.
                    Dim esIncidencia = d.Estado = "FALTA" OrElse d.Estado = "RETARDO" OrElse
                                       d.Estado = "JUSTIFICADA" OrElse d.Estado = "SIN_ENTRADA"
                    If Not soloIncidencias OrElse esIncidencia Then lista.Add(d)
                    f = f.AddDays(1)
                End While
            Next
        End Using
        ' Result order follows the employee query (branch, name, surname), and within each
        ' employee the days ascend.
        Return lista
    End Function

    ''' <summary>Catalogo de empleados que llevan control de asistencia (los mismos que el
    ''' reporte). Incluye la jornada efectiva: hora_entrada del empleado o, si es nula, la de
    ''' la configuracion de la sucursal.</summary>
    Private Function CargarEmpleadosAsistencia(cn As Npgsql.NpgsqlConnection, empleadoId As Integer, sucursalId As Integer) As DataTable
        ' The effective schedule prefers the employee's own entry time, then the branch config,
        ' then 07:30. The delay tolerance works the other way round: the branch value beats the
        ' employee's tolerancia_min, with 10 as default, and valid-entry minutes default to 30.
        ' Left joins keep employees with no branch or no config, who then show an empty branch
        ' name. Only active employees whose checa is true or NULL are included.
        Dim sql = "SELECT e.id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                  "COALESCE(e.numero_empleado::text,'') AS numero_empleado, COALESCE(s.nombre,'') AS sucursal, e.dia_descanso, " &
                  "COALESCE(e.hora_entrada, c.hora_entrada, TIME '07:30:00') AS hora_entrada_efectiva, " &
                  "COALESCE(c.tiempo_retardo, e.tolerancia_min, 10) AS tiempo_retardo, COALESCE(c.entrada_valida_min, 30) AS entrada_valida_min " &
                  "FROM nom_empleados e " &
                  "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "LEFT JOIN nom_sucursal_config c ON c.sucursal_id = e.sucursal_id " &
                  "WHERE e.activo AND COALESCE(e.checa, TRUE) " & If(empleadoId > 0, "AND e.id=@e ", "") &
                  If(sucursalId > 0, "AND e.sucursal_id=@s ", "") & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  " ORDER BY s.nombre, e.nombre, e.apellido"
        Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
            If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
            If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
            Return NominaPos.Llenar(cmd)
        End Using
    End Function

    ''' <summary>Primera entrada / ultima salida real por empleado y dia, resolviendo la
    ''' homologacion (empleado_id o numero de checada) por rango.</summary>
    Private Function CargarMarcas(cn As Npgsql.NpgsqlConnection, ids As String,
                                  desde As Date, hasta As Date) As Dictionary(Of (Integer, Date), (TimeSpan, TimeSpan))
        Dim marcas As New Dictionary(Of (Integer, Date), (TimeSpan, TimeSpan))
        ' A punch is tied to an employee either by its empleado_id or, when that is NULL, by the
        ' employee number matching the punch pin after both are trimmed as text. Employees with an
        ' empty number are kept out of this second path, so blank pins match nobody. MIN and MAX
        ' of the time of day give the first and last punch per calendar day regardless of punch
        ' type, so a shift crossing midnight splits into two days.
        Dim sql = "SELECT e.id, c.fecha_hora::date, MIN(c.fecha_hora::time), MAX(c.fecha_hora::time) " &
                  "FROM chk_checadas c " &
                  "INNER JOIN nom_empleados e ON (c.empleado_id = e.id " &
                  "     OR (c.empleado_id IS NULL " &
                  "         AND COALESCE(e.numero_empleado::text,'') <> '' " &
                  "         AND TRIM(e.numero_empleado::text) = TRIM(c.numero_checada::text))) " &
                  "WHERE e.id IN (" & ids & ") AND c.fecha_hora::date BETWEEN @d AND @h " &
                  "GROUP BY e.id, c.fecha_hora::date"
        Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@h", hasta)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' Keys are stored with .Date so they compare equal to the midnight dates used
                    ' by callers. GROUP BY yields one row per key, so the indexer assignment does
                    ' not overwrite anything.
                    marcas((rd.GetInt32(0), rd.GetDateTime(1).Date)) = (rd.GetTimeSpan(2), rd.GetTimeSpan(3))
                End While
            End Using
        End Using
        Return marcas
    End Function

    ''' <summary>Permisos por dia (tipo legible) resueltos en el rango: justificaciones
    ''' manuales, vacaciones y permisos aprobados.</summary>
    Private Function CargarJustificacionesRango(cn As Npgsql.NpgsqlConnection, ids As String, desde As Date, hasta As Date) As Dictionary(Of (Integer, Date), String)
        ' Later sources overwrite earlier ones for the same employee and day. Manual
        ' justifications are written first, then vacations, then permissions, so a day covered by
        ' a permission shows the permission label.
        Dim just As New Dictionary(Of (Integer, Date), String)
        ' 1) Jornada justificada manualmente.
        Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT empleado_id, fecha, tipo || CASE WHEN COALESCE(observaciones,'')='' THEN '' ELSE ' - ' || observaciones END " &
                "FROM nom_prenomina_justificaciones " &
                "WHERE empleado_id IN (" & ids & ") AND fecha BETWEEN @d AND @h AND activo", cn)
            cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@h", hasta)
            Using rd = cmd.ExecuteReader()
                ' The label read here is the type alone, or "type - observations" when the
                ' observations are not blank.
                While rd.Read() : just((rd.GetInt32(0), rd.GetDateTime(1).Date)) = rd.GetString(2) : End While
            End Using
        End Using
        ' 2) Vacaciones y permisos aprobados cubren los dias del rango.
        For Each tabla As (String, String) In {("nom_vacaciones", "Vacaciones "), ("nom_permisos_empleados", "Permiso ")}
            ' Selects ACTIVO records whose date span overlaps the report range: records that start
            ' no later than hasta and end no earlier than desde.
            Using cmd As New Npgsql.NpgsqlCommand($"SELECT empleado_id, fecha_inicio, fecha_fin, tipo FROM {tabla.Item1} " &
                        "WHERE empleado_id IN (" & ids & ") AND estado='ACTIVO' AND fecha_inicio <= @h AND fecha_fin >= @d", cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim empId = rd.GetInt32(0)
                        ' The label combines the prefix with the text that
                        ' NominaPrenominaPos.EtiquetaTipoPermiso returns for the record's type.
                        Dim etiqueta = tabla.Item2 & NominaPrenominaPos.EtiquetaTipoPermiso(rd.GetString(3))
                        Dim ini = rd.GetDateTime(1).Date
                        ' The span is clipped to the report range so only report days are written.
                        ' A vacation from the 28th of the previous month to the 5th, in a report
                        ' starting on the 1st, fills days 1 through 5.
                        If ini < desde Then ini = desde
                        Dim fin = rd.GetDateTime(2).Date
                        If fin > hasta Then fin = hasta
                        While ini <= fin
                            just((empId, ini)) = etiqueta
                            ini = ini.AddDays(1)
                        End While
                    End While
                End Using
            End Using
        Next
        Return just
    End Function

    ''' <summary>Como estuvo cada sucursal el dia: plantilla (empleados que deberian trabajar),
    ''' asistieron, faltantes y a que hora se hizo la apertura (con quien).</summary>
    Public Function ReporteAsistenciaSucursal(fecha As Date) As DataTable
        ' Returns one row per active branch. plantilla counts active employees whose checa is true
        ' (a NULL checa does not count here) and whose rest day differs from the date's weekday; a
        ' NULL rest day makes that comparison NULL, which leaves the employee out. asistieron
        ' counts those with any punch that day linked by empleado_id only, without the pin
        ' matching used in CargarMarcas. On a holiday, faltantes is forced to 0 and festivo
        ' carries the holiday's description.
        Dim sql = "SELECT s.id AS sucursal_id, s.nombre AS sucursal, " &
                  "COUNT(e.id) AS plantilla, " &
                  "COUNT(c.empleado_id) AS asistieron, " &
                  "CASE WHEN EXISTS (SELECT 1 FROM nom_dias_festivos f WHERE f.fecha = @f) THEN 0 " &
                  "     ELSE COUNT(e.id) - COUNT(c.empleado_id) END AS faltantes, " &
                  "COALESCE((SELECT f.descripcion FROM nom_dias_festivos f WHERE f.fecha = @f), '') AS festivo, " &
                  "(SELECT a.hora_apertura FROM chk_aperturas_diarias a WHERE a.sucursal_id = s.id AND a.fecha = @f) AS hora_apertura, " &
                  "(SELECT TRIM(COALESCE(ea.nombre,'') || ' ' || COALESCE(ea.apellido,'')) FROM chk_aperturas_diarias a " &
                  " LEFT JOIN nom_empleados ea ON ea.id = a.empleado_id WHERE a.sucursal_id = s.id AND a.fecha = @f) AS abrio " &
                  "FROM sis_sucursales s " &
                  "LEFT JOIN nom_empleados e ON e.sucursal_id = s.id AND e.activo AND e.checa " &
                  "   AND EXTRACT(DOW FROM @f)::int <> e.dia_descanso " &
                  "LEFT JOIN (SELECT DISTINCT empleado_id FROM chk_checadas WHERE fecha_hora::date = @f) c ON c.empleado_id = e.id " &
                  "WHERE s.activo " & Sesion.FragmentoFiltroSucursales("s.id") &
                  " GROUP BY s.id, s.nombre ORDER BY s.nombre"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                ' The single @f parameter serves every subquery and the weekday extraction.
                cmd.Parameters.AddWithValue("@f", fecha)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Indexed by DayOfWeek, where 0 is Sunday, to build the Spanish day label of the export.
    ''' </summary>
    Private ReadOnly DiasSemanaEs() As String = {"domingo", "lunes", "martes", "miércoles", "jueves", "viernes", "sábado"}
    ''' <summary>
    ''' Indexed by Month - 1 because months run from 1 to 12.
    ''' </summary>
    Private ReadOnly MesesEs() As String = {"enero", "febrero", "marzo", "abril", "mayo", "junio", "julio", "agosto", "septiembre", "octubre", "noviembre", "diciembre"}

    ''' <summary>hh:mm (o hh:mm:ss cuando conSegundos) para exportacion.</summary>
    Private Function HoraTexto(t As TimeSpan, conSegundos As Boolean) As String
        ' Hours come from the floor of TotalHours rather than the Hours component, so spans of a
        ' day or more keep counting: 26 hours prints "26:00", not "02:00". 07:05:09 prints
        ' "07:05", or "07:05:09" with seconds.
        If Not conSegundos Then Return $"{CInt(Math.Floor(t.TotalHours)):00}:{t.Minutes:00}"
        Return $"{CInt(Math.Floor(t.TotalHours)):00}:{t.Minutes:00}:{t.Seconds:00}"
    End Function

    ''' <summary>"Festivo (descripcion)" para el reporte exportado.</summary>
    Private Function EtiquetaFestivo(descripcion As String) As String
        ' A blank description gives "Festivo". Otherwise the trimmed text goes in parentheses, so
        ' "  X " becomes "Festivo (X)".
        Return If(String.IsNullOrWhiteSpace(descripcion), "Festivo", "Festivo (" & descripcion.Trim() & ")")
    End Function

    ''' <summary>Empleados que llevan checador (jornada diaria de base, con checada activa) de
    ''' una sucursal — para el selector del reporte de asistencia por sucursal.</summary>
    Public Function EmpleadosQueChecan(sucursalId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A NULL type counts as 2, and only type 2 is listed. The branch must match @s and
            ' also pass the session fragment.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT e.id, COALESCE(e.numero_empleado::text,'') AS numero_empleado, " &
                "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS nombre_completo " &
                "FROM nom_empleados e " &
                "WHERE e.activo AND COALESCE(e.checa, TRUE) AND COALESCE(e.tipo_empleado_checada_id, 2) = 2 " &
                "AND e.sucursal_id = @s " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                " ORDER BY e.nombre, e.apellido", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Reporte de asistencia de UN empleado, dia a dia, para exportar: Dia, Entrada
    ''' y Salida (jornada programada), Checo y Salio (marcas reales, hh:mm:ss), Retardo (hh:mm),
    ''' Observacion. Cubre cada dia del rango; los sin marca se etiquetan descanso /
    ''' festivo / falta.</summary>
    Public Function ReporteAsistenciaEmpleado(empleadoId As Integer, desde As Date, hasta As Date) As DataTable
        ' Same 400-day cap as ReporteAsistencia.
        If (hasta - desde).TotalDays > 400 Then Throw New ArgumentException("El reporte de asistencia se limita a un rango de un anio.")

        Dim dt As New DataTable("asistencia")
        ' All columns are strings, and their order is the export layout: scheduled entry, real
        ' entry and lateness, then scheduled exit, real exit and the observation.
        For Each col In {"Dia", "Entrada", "Checo", "Retardo", "Salida", "Salio", "Observacion"}
            dt.Columns.Add(col, GetType(String))
        Next

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Jornada programada: horario propio o, si es nulo, el de la sucursal.
            Dim jornada As DataTable
            ' Unlike CargarEmpleadosAsistencia, the delay tolerance here ignores the employee's
            ' tolerancia_min and uses only the branch value or 10. The scheduled exit falls back
            ' to the branch and then to 17:00, and a NULL rest day becomes 0, Sunday.
            Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT COALESCE(e.hora_entrada, c.hora_entrada, TIME '07:30:00') AS hora_entrada, " &
                    "COALESCE(e.hora_salida, c.hora_salida, TIME '17:00:00') AS hora_salida, " &
                    "COALESCE(e.dia_descanso, 0) AS dia_descanso, " &
                    "COALESCE(c.tiempo_retardo, 10) AS tiempo_retardo, COALESCE(c.entrada_valida_min, 30) AS entrada_valida_min " &
                    "FROM nom_empleados e " &
                    "LEFT JOIN nom_sucursal_config c ON c.sucursal_id = e.sucursal_id " &
                    "WHERE e.id = @e " & Sesion.FragmentoFiltroSucursales("e.sucursal_id"), cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                jornada = NominaPos.Llenar(cmd)
            End Using
            ' No row means the employee does not exist or the session branch fragment excluded it.
            ' The caller then gets the empty table with its columns.
            If jornada.Rows.Count = 0 Then Return dt
            Dim jr = jornada.Rows(0)
            Dim horaEntrada = CType(jr("hora_entrada"), TimeSpan)
            Dim horaSalida = CType(jr("hora_salida"), TimeSpan)
            Dim descanso = Convert.ToInt32(jr("dia_descanso"))
            Dim retardoMin = Convert.ToInt32(jr("tiempo_retardo"))
            Dim valida = Convert.ToInt32(jr("entrada_valida_min"))
            ' The thresholds are fixed per employee, so they are computed once. Entry 07:30 with
            ' 10 and 30 minutes gives 07:40 for punctuality and 08:10 as the last accepted entry.
            Dim limiteRetardo = horaEntrada.Add(TimeSpan.FromMinutes(retardoMin))
            Dim limiteEntrada = limiteRetardo.Add(TimeSpan.FromMinutes(valida))

            ' Reuses CargarMarcas with a one-id list.
            Dim marcas = CargarMarcas(cn, empleadoId.ToString(), desde, hasta)
            Dim festivos = DiasFestivosPos.CargarFestivos(cn, Nothing, desde, hasta)

            ' Walking .Date values means a time part in desde or hasta neither shifts the days nor
            ' breaks key matching.
            Dim f As Date = desde.Date
            While f <= hasta.Date
                Dim linea = dt.NewRow()
                ' Builds the Spanish weekday, a two-digit day, the Spanish month name and the
                ' year, so day 5 prints as 05.
                linea("Dia") = $"{DiasSemanaEs(CInt(f.DayOfWeek))}, {f.Day:00} de {MesesEs(f.Month - 1)} de {f.Year}"
                linea("Entrada") = HoraTexto(horaEntrada, False)
                linea("Salida") = HoraTexto(horaSalida, False)
                linea("Checo") = ""
                linea("Salio") = ""
                linea("Retardo") = ""
                ' Here punches are checked before the rest day, so a punch on the rest day is
                ' graded like any workday, while ReporteAsistencia shows such a day as DESCANSO.
                Dim m As (TimeSpan, TimeSpan) = Nothing
                If marcas.TryGetValue((empleadoId, f), m) Then
                    ' Same entry and exit rules as ReporteAsistencia: the first punch is an entry
                    ' only up to the valid-entry limit, and the last punch is an exit only after
                    ' that limit.
                    Dim teChecoEntrada = m.Item1 <= limiteEntrada
                    Dim teChecoSalida = m.Item2 > limiteEntrada
                    If teChecoEntrada Then linea("Checo") = HoraTexto(m.Item1, True)
                    If teChecoSalida Then linea("Salio") = HoraTexto(m.Item2, True)
                    If teChecoEntrada Then
                        ' A punch up to and including the delay limit counts as punctual, with
                        ' lateness "00:00".
                        If m.Item1 <= limiteRetardo Then
                            linea("Retardo") = "00:00"
                            linea("Observacion") = "Puntual"
                        Else
                            ' Lateness here runs from the scheduled entry, not from the delay
                            ' limit. Entry 07:30 and a punch at 07:52:40 give "00:22", where
                            ' ReporteAsistencia reports 13 minutes. HoraTexto floors, so the
                            ' seconds are dropped.
                            linea("Retardo") = HoraTexto(m.Item1 - horaEntrada, False)
                            linea("Observacion") = "Retardo"
                        End If
                    Else
                        linea("Observacion") = "Sin entrada"
                    End If
                ElseIf CInt(f.DayOfWeek) = descanso Then
                    linea("Observacion") = "Descanso"
                ElseIf festivos.ContainsKey(f) Then
                    ' Festivo: se justifica solito y sin retardo (cadena vacia).
                    linea("Observacion") = EtiquetaFestivo(festivos(f))
                Else
                    linea("Observacion") = "Falta"
                End If
                dt.Rows.Add(linea)
                f = f.AddDays(1)
            End While
        End Using
        Return dt
    End Function

    ''' <summary>Empleados de UNA sucursal con su estado de asistencia en una fecha concreta.</summary>
    ''' <param name="estado">TODOS, ASISTIERON (en tiempo + retardo), FALTARON o SIN_ENTRADA.</param>
    Public Function ReporteAsistenciaSucursalEmpleados(sucursalId As Integer, fecha As Date,
                                                       Optional estado As String = "TODOS") As DataTable
        ' All columns are strings in display order. The "entrada" column receives the employee's
        ' effective punctuality limit, not the scheduled entry.
        Dim dt As New DataTable("asistencia_sucursal")
        For Each col In {"numero_empleado", "nombre_completo", "fecha", "hora_checada", "entrada", "estado"}
            dt.Columns.Add(col, GetType(String))
        Next
        ' Rows are buffered as (0 if punched else 1, first punch, name, values) so they can be
        ' sorted after the loop.
        Dim filas As New List(Of (Integer, TimeSpan, String, Object()))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Umbrales de la sucursal: retardo, tolerancia cuando la apertura fue tarde y
            ' minutos tras el umbral despues de los cuales la marca ya no cuenta como entrada.
            Dim retardoMin = 10, tolEncargado = 3, limiteMin = 30
            Dim entradaSuc As New TimeSpan(7, 30, 0)
            Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT COALESCE(tiempo_retardo,10), COALESCE(apertura_tolerancia_min,3), COALESCE(entrada_valida_min,30), " &
                    "COALESCE(hora_entrada, TIME '07:30:00') FROM nom_sucursal_config WHERE sucursal_id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        retardoMin = Convert.ToInt32(rd.GetValue(0))
                        tolEncargado = Convert.ToInt32(rd.GetValue(1))
                        limiteMin = Convert.ToInt32(rd.GetValue(2))
                        entradaSuc = rd.GetTimeSpan(3)
                    End If
                End Using
            End Using
            ' Zero or negative delay and opener tolerance fall back to 10 and 3, so a branch
            ' configured with 0 still gets them. Valid-entry minutes accept 0, and only negatives
            ' fall back to 30.
            If retardoMin <= 0 Then retardoMin = 10
            If tolEncargado <= 0 Then tolEncargado = 3
            If limiteMin < 0 Then limiteMin = 30

            ' Dia festivo: quienes no checaron se justifican como festivo.
            Dim festivos = DiasFestivosPos.CargarFestivos(cn, Nothing, fecha.Date, fecha.Date)
            ' The holiday lookup covers a one-day range. When the day is a holiday, the label is
            ' built from the first description found.
            Dim etiquetaFestivo = If(festivos.Count > 0, NominaReportesPos.EtiquetaFestivo(festivos.Values.First()), "")

            ' Apertura de la sucursal registrada ese dia.
            Dim aperturaRegistrada = False
            Dim horaApertura As TimeSpan = TimeSpan.Zero
            ' Only a row with a recorded opening time counts, and LIMIT 1 takes a single row if
            ' several exist.
            Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT hora_apertura FROM chk_aperturas_diarias WHERE sucursal_id=@s AND fecha=@f AND hora_apertura IS NOT NULL LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@f", fecha.Date)
                Dim ap = cmd.ExecuteScalar()
                ' In a single-line If, every colon-joined statement belongs to Then, so the flag
                ' and the time are both set only for a real value.
                If ap IsNot Nothing AndAlso Not IsDBNull(ap) Then aperturaRegistrada = True : horaApertura = CType(ap, TimeSpan)
            End Using

            ' Empleados de la sucursal que checan.
            Dim plantilla As DataTable
            ' Same employee filter as EmpleadosQueChecan. It also reads the raw hora_entrada (a
            ' NULL falls back to the branch entry below), the pay type, the rest day (NULL as 0)
            ' and whether the employee is an active opener of this branch.
            Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT e.id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS nombre_completo, " &
                    "COALESCE(e.numero_empleado::text,'') AS numero_empleado, e.hora_entrada, " &
                    "COALESCE(e.tipo_pago,'') AS tipo_pago, COALESCE(e.dia_descanso,0) AS dia_descanso, " &
                    "EXISTS (SELECT 1 FROM chk_encargados_apertura sea WHERE sea.sucursal_id=@s AND sea.empleado_id=e.id AND sea.activo) AS es_encargado " &
                    "FROM nom_empleados e WHERE e.activo AND COALESCE(e.checa, TRUE) AND COALESCE(e.tipo_empleado_checada_id,2)=2 " &
                    "AND e.sucursal_id=@s " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & " ORDER BY e.nombre, e.apellido", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                plantilla = NominaPos.Llenar(cmd)
            End Using
            ' Sin empleados que checan no hay nada que reportar.
            If plantilla.Rows.Count = 0 Then Return dt
            ' The table is non-empty here, so the IN list built from these ids is never empty.
            Dim idsPlantilla = String.Join(",", plantilla.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("id"))))

            ' Marcas reales del dia.
            Dim marcas = CargarMarcas(cn, idsPlantilla, fecha.Date, fecha.Date)

            For Each r As DataRow In plantilla.Rows
                Dim empId = CInt(r("id"))
                ' The employee's own entry time wins; otherwise the branch entry applies, which
                ' itself defaults to 07:30.
                Dim entradaEmp = If(Not IsDBNull(r("hora_entrada")), CType(r("hora_entrada"), TimeSpan), entradaSuc)
                ' Umbral de puntualidad: su hora de entrada mas el retardo de la sucursal.
                Dim limite As TimeSpan = entradaEmp.Add(TimeSpan.FromMinutes(retardoMin))
                ' Excepcion: si la sucursal se abrio despues de ese umbral y el empleado no es
                ' el encargado de apertura, su umbral se corre a la hora de apertura mas la
                ' tolerancia.
                If aperturaRegistrada AndAlso Not CBool(r("es_encargado")) AndAlso horaApertura >= limite Then
                    ' Worked example: entry 07:30 with 10 delay minutes gives a 07:40 limit. If
                    ' the branch opened at 07:55, a non-opener's limit moves to 07:58 with 3
                    ' tolerance minutes, while the opener keeps 07:40. An opening at 07:35 is
                    ' before the limit and changes nothing. The test is >=, so an opening exactly
                    ' at 07:40 also moves the limit, to 07:43.
                    limite = horaApertura.Add(TimeSpan.FromMinutes(tolEncargado))
                End If
                Dim marca As (TimeSpan, TimeSpan) = Nothing
                Dim checo = marcas.TryGetValue((empId, fecha.Date), marca)
                Dim estadoTexto As String
                ' Without a punch the order is rest day, then holiday, then Falta. With a punch,
                ' neither the rest day nor the holiday is considered.
                If Not checo Then
                    If CInt(fecha.DayOfWeek) = Convert.ToInt32(r("dia_descanso")) Then
                        estadoTexto = "Descanso"
                    ElseIf etiquetaFestivo <> "" Then
                        ' Dia festivo y nadie checo: se justifica solito, sin "Falta".
                        estadoTexto = etiquetaFestivo
                    Else
                        estadoTexto = "Falta"
                    End If
                ElseIf marca.Item1 <= limite Then
                    ' With a 07:40 limit and 30 valid-entry minutes: a punch up to 07:40 is En
                    ' tiempo, from 07:41 to 08:10 is Retardo, and after 08:10 is Sin entrada.
                    estadoTexto = "En tiempo"
                ElseIf marca.Item1 > limite.Add(TimeSpan.FromMinutes(limiteMin)) Then
                    ' Paso la tolerancia ademas de su umbral: no es solo retardo, se marca
                    ' como sin entrada.
                    estadoTexto = "Sin entrada"
                Else
                    estadoTexto = "Retardo"
                End If
                ' Only the first punch is shown; this report does not use the last punch.
                Dim horaChecada As String = If(checo, HoraTexto(marca.Item1, True), "")
                ' Un empleado de pago diario sin checada no se lista; los demas si, con su
                ' descanso, festivo o falta.
                If checo OrElse Not String.Equals(r("tipo_pago").ToString().Trim(), "Diario", StringComparison.OrdinalIgnoreCase) Then
                    ' Reached only by employees who punched and by those whose pay type is not
                    ' "Diario" (trimmed, case-insensitive). A daily-paid employee without a punch
                    ' is dropped entirely, even on a rest day or holiday.
                    Dim pasaFiltro = True
                    Select Case (If(estado, "TODOS")).ToUpperInvariant()
                        Case "ASISTIERON" : pasaFiltro = (estadoTexto = "En tiempo" OrElse estadoTexto = "Retardo")
                        Case "FALTARON" : pasaFiltro = (estadoTexto = "Falta")
                        Case "SIN_ENTRADA" : pasaFiltro = (estadoTexto = "Sin entrada")
                    End Select
                    ' Non-punchers get TimeSpan.MaxValue, so within their group only the name
                    ' decides the order.
                    If pasaFiltro Then filas.Add((If(checo, 0, 1), If(checo, marca.Item1, TimeSpan.MaxValue), r("nombre_completo").ToString().Trim(),
                        New Object() {r("numero_empleado").ToString().Trim(), r("nombre_completo").ToString().Trim(),
                             fecha.ToString(FormatoPos.FormatoFecha), horaChecada, HoraTexto(limite, False), estadoTexto}))
                End If
            Next
        End Using

        ' Orden: primero quienes checaron, hora mas temprana, alfabetico.
        For Each fila In filas.OrderBy(Function(x) x.Item1).ThenBy(Function(x) x.Item2).ThenBy(Function(x) x.Item3, StringComparer.CurrentCultureIgnoreCase)
            dt.Rows.Add(fila.Item4)
        Next
        Return dt
    End Function

    ''' <summary>Checadas resumidas por reloj en un rango.</summary>
    Public Function ReporteChecadasPorReloj(desde As Date, hasta As Date) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Clocks with no punches in the range are still listed, because the date condition
            ' sits in the LEFT JOIN rather than in WHERE; their counts are 0 and first/last are
            ' NULL. empleados counts distinct linked employees and ignores unlinked punches, which
            ' sin_resolver counts separately. No session fragment is appended here.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT r.id, r.nombre AS reloj, COALESCE(s.nombre,'') AS sucursal, r.ip, r.activo, " &
                "COUNT(c.id) AS checadas, COUNT(DISTINCT c.empleado_id) AS empleados, " &
                "COUNT(c.id) FILTER (WHERE c.empleado_id IS NULL) AS sin_resolver, " &
                "MIN(c.fecha_hora) AS primera, MAX(c.fecha_hora) AS ultima, r.ultima_descarga " &
                "FROM chk_relojes r " &
                "LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id " &
                "LEFT JOIN chk_checadas c ON c.reloj_id = r.id AND c.fecha_hora::date BETWEEN @d AND @h " &
                "GROUP BY r.id, r.nombre, s.nombre, r.ip, r.activo, r.ultima_descarga " &
                "ORDER BY s.nombre, r.nombre", cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Reporte de aperturas dia a dia: incluye TODOS los dias del rango y todas las
    ''' sucursales (con o sin apertura registrada). Los dias sin apertura salen como "Sin
    ''' apertura / Sin checada".</summary>
    ''' <param name="estado">TODOS, EN_TIEMPO, DENTRO_TOLERANCIA, TARDE o SIN_APERTURA.</param>
    Public Function ReporteAperturas(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        Dim dt As New DataTable("aperturas")
        For Each col In {"numero_empleado", "id_sucursal", "sucursal", "fecha", "hora_prog", "hora_apertura", "min_tarde", "tol", "limite_personal", "encargado", "estado", "origen"}
            dt.Columns.Add(col, GetType(String))
        Next
        ' The es-MX culture makes the "dddd" part of the date print Spanish day names.
        Dim cultura As New Globalization.CultureInfo("es-MX")
        ' Rows are buffered with their date and branch name so they can be sorted and filtered
        ' after both loops.
        Dim filas As New List(Of (Date, String, Object()))
        Dim estadoSel = If(estado, "TODOS").ToUpperInvariant()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Catalogo de sucursales con su config (incluye sucursales sin apertura en el rango).
            Dim sucursales As DataTable
            ' The config defaults here are 07:30, 10 delay minutes, 15 opening-tolerance minutes
            ' (the per-employee report uses 3) and Sunday closed. Branches without a config row
            ' still appear, with these defaults.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT s.id, s.nombre, COALESCE(c.hora_entrada, TIME '07:30:00') AS hora_entrada, " &
                "COALESCE(c.tiempo_retardo,10) AS tiempo_retardo, COALESCE(c.apertura_tolerancia_min,15) AS apertura_tolerancia_min, " &
                "COALESCE(c.abre_domingo,FALSE) AS abre_domingo FROM sis_sucursales s LEFT JOIN nom_sucursal_config c ON c.sucursal_id = s.id " &
                "WHERE s.activo " & If(sucursalId > 0, "AND s.id=@s ", "") & Sesion.FragmentoFiltroSucursales("s.id") & " ORDER BY s.id", cn)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                sucursales = NominaPos.Llenar(cmd)
            End Using

            For Each sr As DataRow In sucursales.Rows
                Dim sucId = CInt(sr("id"))
                Dim horaProg As TimeSpan = CType(sr("hora_entrada"), TimeSpan)
                ' Delay minutes are clamped to 0 or more, and the opening tolerance to at least 1.
                Dim tarde = Math.Max(0, CInt(sr("tiempo_retardo")))
                Dim valida = Math.Max(1, CInt(sr("apertura_tolerancia_min")))
                Dim abreDomingo = CBool(sr("abre_domingo"))
                Dim conApertura As New HashSet(Of Date)

                ' Aperturas registradas.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT a.fecha, a.hora_apertura, COALESCE(e.numero_empleado::text,'') AS numero_empleado, " &
                    "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS encargado " &
                    "FROM chk_aperturas_diarias a LEFT JOIN nom_empleados e ON e.id = a.empleado_id " &
                    "WHERE a.sucursal_id=@s AND a.fecha BETWEEN @d AND @h AND a.hora_apertura IS NOT NULL ORDER BY a.fecha", cn)
                    cmd.Parameters.AddWithValue("@s", sucId)
                    cmd.Parameters.AddWithValue("@d", desde.Date)
                    cmd.Parameters.AddWithValue("@h", hasta.Date)
                    For Each ra As DataRow In NominaPos.Llenar(cmd).Rows
                        Dim f As Date = CDate(ra("fecha")).Date
                        ' A Sunday opening at a branch that does not open on Sundays is skipped.
                        ' The fill loop below also skips those Sundays, so they do not appear at
                        ' all.
                        If f.DayOfWeek = DayOfWeek.Sunday AndAlso Not abreDomingo Then Continue For
                        Dim ho As TimeSpan = CType(ra("hora_apertura"), TimeSpan)
                        ' Whole minutes after the scheduled time, floored and clamped at 0:
                        ' scheduled 07:30 and opened at 07:36:50 gives 6, and an early opening
                        ' gives 0.
                        Dim minTarde = Math.Max(0, CInt(Math.Floor((ho - horaProg).TotalMinutes)))
                        Dim limiteEnt As TimeSpan = horaProg.Add(TimeSpan.FromMinutes(tarde))
                        ' With 10 delay minutes the limit is 07:40. An opening at 07:36 is En
                        ' tiempo and shows 07:40 as limite_personal. An opening at 07:45 is Tarde
                        ' and shows 07:45 plus 15 tolerance minutes, 08:00. The test is >=, so an
                        ' opening at exactly 07:40 is Tarde.
                        Dim est As String = If(ho >= limiteEnt, "Tarde", "En tiempo")
                        Dim limiteTxt As TimeSpan = If(ho >= limiteEnt, ho.Add(TimeSpan.FromMinutes(valida)), limiteEnt)
                        ' Marks the day as opened so the fill loop skips it. Several openings on
                        ' one day each produce their own row.
                        conApertura.Add(f)
                        ' The value order matches the 12 declared columns, and the filter later
                        ' reads positions 6, 10 and 11.
                        filas.Add((f, sr("nombre").ToString(), New Object() {ra("numero_empleado").ToString(),
                            sucId.ToString(), sr("nombre").ToString(), f.ToString("dddd " & FormatoPos.FormatoFecha, cultura),
                            horaProg.ToString("hh\:mm"), ho.ToString("hh\:mm\:ss"),
                            minTarde.ToString(), tarde.ToString(), limiteTxt.ToString("hh\:mm"),
                            ra("encargado").ToString(), est, "Checada"}))
                    Next
                End Using

                ' Días del rango sin apertura registrada.
                Dim dia As Date = desde.Date
                ' Every day of the range without a recorded opening gets a row with state "Sin
                ' apertura", origin "Sin checada" and 0 minutes late; Sundays are included only
                ' when the branch opens them.
                While dia <= hasta.Date
                    If dia.DayOfWeek <> DayOfWeek.Sunday OrElse abreDomingo Then
                        If Not conApertura.Contains(dia) Then
                            filas.Add((dia, sr("nombre").ToString(), New Object() {"", sucId.ToString(), sr("nombre").ToString(),
                                dia.ToString("dddd " & FormatoPos.FormatoFecha, cultura), horaProg.ToString("hh\:mm"),
                                "", "0", tarde.ToString(), "", "", "Sin apertura", "Sin checada"}))
                        End If
                    End If
                    dia = dia.AddDays(1)
                End While
            Next
        End Using

        ' Más reciente primero; dentro de cada día, por sucursal.
        For Each fila In filas.OrderByDescending(Function(x) x.Item1).ThenBy(Function(x) x.Item2, StringComparer.CurrentCultureIgnoreCase)
            ' Filtro de estado (columnas: min_tarde=6, estado=10, origen=11).
            Dim estadoFila As String = fila.Item3(10).ToString()
            ' Parsed back from the text stored in the row; missing-day rows store "0".
            Dim minTardeF As Integer = CInt(fila.Item3(6).ToString())
            Dim pasa As Boolean
            Select Case estadoSel
                ' "En tiempo" rows are split by minutes late: 0 for EN_TIEMPO, 1 or more for
                ' DENTRO_TOLERANCIA. An opening at 07:30:40 floors to 0 and is EN_TIEMPO, while
                ' 07:33 is DENTRO_TOLERANCIA. Missing-day rows match only SIN_APERTURA or the
                ' default.
                Case "EN_TIEMPO" : pasa = (estadoFila = "En tiempo" AndAlso minTardeF = 0)
                Case "DENTRO_TOLERANCIA" : pasa = (estadoFila = "En tiempo" AndAlso minTardeF >= 1)
                Case "TARDE" : pasa = (estadoFila = "Tarde")
                Case "SIN_APERTURA" : pasa = (fila.Item3(11).ToString() = "Sin checada")
                Case Else : pasa = True
            End Select
            If pasa Then dt.Rows.Add(fila.Item3)
        Next
        Return dt
    End Function

    ''' <summary>Detalle de checadas por checador (reloj) en un rango y, opcionalmente, de un
    ''' reloj concreto. Incluye el empleado resuelto (homologacion) y el pin, para cotejar
    ''' quien checo y en que aparato cuando un empleado reporta un error.</summary>
    Public Function ReporteChecadasPorChecador(desde As Date, hasta As Date, Optional relojId As Integer = 0) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' When a punch is not linked to an employee, the name falls back to the name stored on
            ' the clock for that pin and clock. homologado is "Sí" only when the linked employee
            ' exists. A NULL origin counts as RELOJ, and unknown origins also print "Reloj". Dates
            ' are formatted in SQL, so they come back as text, newest first, and the session
            ' fragment is applied to the clock's branch.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT to_char(c.fecha_hora,'DD/MM/YYYY HH24:MI:SS') AS fecha_hora, " &
                "COALESCE(r.nombre,'(sin checador)') AS checador, " &
                "c.numero_checada AS pin, " &
                "COALESCE(NULLIF(TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')),''), er.nombre, '') AS empleado, " &
                "CASE WHEN e.id IS NOT NULL THEN 'Sí' ELSE 'No' END AS homologado, " &
                "COALESCE(c.tipo_marca,0) AS tipo_marca, " &
                "CASE COALESCE(c.origen_registro,'RELOJ') WHEN 'MOVIL' THEN 'Móvil' WHEN 'ADMS' THEN 'ADMS' WHEN 'MANUAL' THEN 'Manual' ELSE 'Reloj' END AS origen, " &
                "to_char(c.fecha_descarga,'DD/MM/YYYY HH24:MI:SS') AS descargado " &
                "FROM chk_checadas c LEFT JOIN chk_relojes r ON r.id = c.reloj_id " &
                "LEFT JOIN nom_empleados e ON e.id = c.empleado_id " &
                "LEFT JOIN chk_empleados_reloj er ON er.numero_checada = c.numero_checada " &
                "AND er.reloj_origen_id = c.reloj_id " &
                "WHERE c.fecha_hora::date BETWEEN @d AND @h " &
                If(relojId > 0, "AND c.reloj_id=@r ", "") & Sesion.FragmentoFiltroSucursales("c.sucursal_reloj_id") &
                " ORDER BY c.fecha_hora DESC", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                If relojId > 0 Then cmd.Parameters.AddWithValue("@r", relojId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Checadas que quedaron registradas en una sucursal distinta a la del empleado
    ''' (es_excepcion). Muestra a que sucursal pertenece el empleado y en cual registro.</summary>
    Public Function ReporteChecadasEnOtraSucursal(desde As Date, hasta As Date) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner join keeps only punches linked to an employee and flagged as exceptions.
            ' Both the clock's branch and the employee's branch are passed to the session
            ' fragment.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT c.fecha_hora, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                "COALESCE(e.numero_empleado::text,'') AS numero, COALESCE(sp.nombre,'') AS sucursal_empleado, " &
                "COALESCE(sr.nombre,'') AS sucursal_checada, COALESCE(r.nombre,'') AS reloj " &
                "FROM chk_checadas c INNER JOIN nom_empleados e ON e.id = c.empleado_id " &
                "LEFT JOIN sis_sucursales sp ON sp.id = e.sucursal_id " &
                "LEFT JOIN sis_sucursales sr ON sr.id = c.sucursal_reloj_id " &
                "LEFT JOIN chk_relojes r ON r.id = c.reloj_id " &
                "WHERE c.es_excepcion AND c.fecha_hora::date BETWEEN @d AND @h " &
                Sesion.FragmentoFiltroSucursales("c.sucursal_reloj_id", "e.sucursal_id") &
                " ORDER BY c.fecha_hora DESC", cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Empleados del reloj sin homologar e incidencia (checadas huerfanas).</summary>
    Public Function ReporteHomologacion() As DataTable
        ' Lists active clock-side employees not linked to any employee, each with the number of
        ' punches from the same pin and clock that are still unlinked, largest count first.
        Return NominaPos.ConsultarTabla(
            "SELECT er.id, er.numero_checada, er.nombre AS nombre_en_reloj, " &
            "COALESCE(r.nombre,'') AS reloj, COALESCE(s.nombre,'') AS sucursal, " &
            "er.existe_en_varios_checadores, " &
            "(SELECT COUNT(*) FROM chk_checadas c WHERE c.numero_checada = er.numero_checada  " &
            " AND c.reloj_id = er.reloj_origen_id AND c.empleado_id IS NULL) AS checadas_huerfanas " &
            "FROM chk_empleados_reloj er " &
            "LEFT JOIN chk_relojes r ON r.id = er.reloj_origen_id " &
            "LEFT JOIN sis_sucursales s ON s.id = er.sucursal_id " &
            "WHERE er.empleado_id IS NULL AND er.activo " &
            "ORDER BY checadas_huerfanas DESC, r.nombre, er.numero_checada")
    End Function

    ''' <summary>Conceptos ganados por empleado en un rango. Respeta "importe=0 no cuenta":
    ''' solo se incluye lo que realmente se aplico.</summary>
    Public Function ReporteConceptosGanados(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                            Optional conceptoId As Integer = 0) As DataTable
        ' Only pre-payrolls lying wholly inside the range count (start on or after desde, end on
        ' or before hasta), so a period that straddles either edge is excluded;
        ' ReporteBonosDeducciones uses overlap instead. Zero amounts and INFO rows are excluded,
        ' while a NULL type is kept. For each concept-employee pair, veces is the row count and
        ' total is the sum of amounts.
        Dim sql = "SELECT dc.concepto_id, dc.concepto, dc.tipo, d.empleado_id, d.empleado, d.numero, " &
                  "d.sucursal, COUNT(*) AS veces, SUM(dc.importe) AS total " &
                  "FROM nom_prenomina_detalle_conceptos dc " &
                  "INNER JOIN nom_prenominas p ON p.id = dc.prenomina_id " &
                  "INNER JOIN nom_prenomina_detalle d ON d.prenomina_id = dc.prenomina_id AND d.empleado_id = dc.empleado_id " &
                  "WHERE p.fecha_inicio >= @d AND p.fecha_fin <= @h AND dc.importe <> 0 " &
                  "AND UPPER(COALESCE(dc.tipo,'')) <> 'INFO' " &
                  If(sucursalId > 0, "AND p.sucursal_id=@s ", "") & If(conceptoId > 0, "AND dc.concepto_id=@c ", "") &
                  Sesion.FragmentoFiltroSucursales("p.sucursal_id") &
                  " GROUP BY dc.concepto_id, dc.concepto, dc.tipo, d.empleado_id, d.empleado, d.numero, d.sucursal " &
                  "ORDER BY dc.tipo, dc.concepto, d.empleado"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If conceptoId > 0 Then cmd.Parameters.AddWithValue("@c", conceptoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Reporte detallado por empleado y concepto de TODOS los bonos y deducciones,
    ''' marcando si se ganaron/aplicaron o se perdieron/no se aplicaron, por que (regla) y
    ''' cuanto importaron, en un rango de fechas.</summary>
    Public Function ReporteBonosDeducciones(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                            Optional tipo As String = "TODOS", Optional resultado As String = "TODOS") As DataTable
        ' Here any pre-payroll overlapping the range counts. resultado is Ganado or Perdido for
        ' BONO and VIAJE depending on whether the amount is positive, Aplicado for a positive
        ' DEDUCCION, and No aplicado for everything else, including other types with positive
        ' amounts. The resultado filter keeps amounts above 0 or equal to 0, so negative amounts
        ' appear only without that filter. Within each employee and period, BONO rows sort first.
        Dim sql = "SELECT p.fecha_inicio, p.fecha_fin, p.estado AS estado_prenomina, d.sucursal, d.empleado, d.numero, " &
                  "c.concepto, c.tipo, " &
                  "CASE WHEN c.tipo IN ('BONO','VIAJE') AND c.importe > 0 THEN 'Ganado' " &
                  "     WHEN c.tipo IN ('BONO','VIAJE') THEN 'Perdido' " &
                  "     WHEN c.tipo='DEDUCCION' AND c.importe > 0 THEN 'Aplicado' " &
                  "     ELSE 'No aplicado' END AS resultado, " &
                  "c.origen, c.regla, c.importe, c.aprobado, COALESCE(c.observacion,'') AS observacion " &
                  "FROM nom_prenomina_detalle_conceptos c " &
                  "INNER JOIN nom_prenomina_detalle d ON d.prenomina_id = c.prenomina_id AND d.empleado_id = c.empleado_id " &
                  "INNER JOIN nom_prenominas p ON p.id = c.prenomina_id " &
                  "WHERE p.fecha_inicio <= @h AND p.fecha_fin >= @d AND UPPER(COALESCE(c.tipo,'')) <> 'INFO' " &
                  Sesion.FragmentoFiltroSucursales("d.sucursal_id") &
                  If(sucursalId > 0, " AND d.sucursal_id=@s ", "") &
                  If(Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo <> "TODOS", " AND c.tipo=@tipo ", "") &
                  If(resultado = "GANADOS/APLICADOS", " AND c.importe > 0 ",
                     If(resultado = "PERDIDOS/NO APLICADOS", " AND c.importe = 0 ", "")) &
                  " ORDER BY d.sucursal, d.empleado, p.fecha_inicio DESC, " &
                  "CASE WHEN c.tipo='BONO' THEN 0 ELSE 1 END, c.concepto"
        ' The parameters mirror the optional fragments: @s and @tipo are added under the same
        ' conditions that added their placeholders.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo <> "TODOS" Then cmd.Parameters.AddWithValue("@tipo", tipo)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Adelantos otorgados en un rango, con su estado y, si ya se aplicaron, el
    ''' periodo de nomina en el que se descontaron.</summary>
    Public Function ReporteAdelantos(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                     Optional empleadoId As Integer = 0, Optional ver As String = "TODOS") As DataTable
        ' "Aplicado" puede venir marcado con la bandera o como estado; se acepta el doble
        ' criterio para que los registros aplicados antes de unificarlo no queden como
        ' "pendientes".
        Dim whereAplicado = "(a.aplicado OR UPPER(COALESCE(a.estado,''))='APLICADO')"
        ' The applied test is spliced into both display columns and into the filter, so all three
        ' stay consistent. PENDIENTES needs state ACTIVO and not applied, CANCELADOS needs state
        ' CANCELADO, and any other ver value applies no filter. The branch shown and filtered is
        ' the advance's own, not the employee's current one. nomina shows the period as two
        ' dd/mm/yyyy dates only for applied advances.
        Dim sql = "SELECT e.numero_empleado AS numero, a.id, a.fecha, COALESCE(s.nombre,'') AS sucursal, " &
                  "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, a.cantidad, " &
                  "a.estado, CASE WHEN " & whereAplicado & " THEN 'Si' ELSE 'No' END AS aplicado_texto, " &
                  "CASE WHEN " & whereAplicado & " THEN TO_CHAR(a.fecha_nomina_inicio,'DD/MM/YYYY') || ' - ' || TO_CHAR(a.fecha_nomina_fin,'DD/MM/YYYY') ELSE '' END AS nomina, " &
                  "COALESCE(a.observaciones,'') AS observaciones " &
                  "FROM nom_adelantos a " &
                  "INNER JOIN nom_empleados e ON e.id = a.empleado_id " &
                  "LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id " &
                  "WHERE a.fecha BETWEEN @d AND @h " & Sesion.FragmentoFiltroSucursales("a.sucursal_id") &
                  If(sucursalId > 0, " AND a.sucursal_id=@s ", "") & If(empleadoId > 0, " AND a.empleado_id=@e ", "") &
                  If(ver = "PENDIENTES", " AND a.estado='ACTIVO' AND NOT " & whereAplicado & " ",
                     If(ver = "APLICADOS", " AND " & whereAplicado & " ",
                     If(ver = "CANCELADOS", " AND a.estado='CANCELADO' ", ""))) &
                  " ORDER BY a.fecha DESC, s.nombre, empleado"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Prestamos otorgados en un rango, con monto, descuento por periodo, pagado,
    ''' saldo pendiente y estado.</summary>
    Public Function ReportePrestamos(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                     Optional empleadoId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        Dim sql = "SELECT e.numero_empleado AS numero, p.id, p.fecha_prestamo, COALESCE(s.nombre,'') AS sucursal, " &
                  "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, p.monto_total, " &
                  "p.monto_descuento, (p.monto_total - p.saldo_pendiente) AS pagado, p.saldo_pendiente, " &
                  "p.estado, COALESCE(p.observaciones,'') AS observaciones " &
                  "FROM nom_prestamos p " &
                  "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                  "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "WHERE p.fecha_prestamo BETWEEN @d AND @h " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  If(sucursalId > 0, " AND e.sucursal_id=@s ", "") & If(empleadoId > 0, " AND p.empleado_id=@e ", "") &
                  If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", " AND p.estado=@estado ") &
                  " ORDER BY p.fecha_prestamo DESC, s.nombre, empleado"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Detalle por movimiento de los mismos prestamos del <see cref="ReportePrestamos"/>:
    ''' una fila por cada movimiento (alta, abonos y cancelacion), con el No. Mov por prestamo
    ''' (0 = alta, 1..n = abonos) y el saldo despues de cada movimiento.</summary>
    Public Function ReportePrestamosDetallado(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                              Optional empleadoId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        ' No. Mov: numero del pago dentro del prestamo (la alta y la cancelacion no cuentan).
        Dim sql = "SELECT e.numero_empleado AS numero, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                  "COALESCE(s.nombre,'') AS sucursal, p.id AS prestamo_id, p.fecha_prestamo, p.monto_total, " &
                  "p.monto_descuento, p.estado, " &
                  "SUM(CASE WHEN m.tipo IN ('ALTA','CANCELACION') THEN 0 ELSE 1 END) OVER (PARTITION BY p.id ORDER BY m.fecha_movimiento, m.id) AS no_mov, " &
                  "m.fecha_movimiento, m.tipo, m.importe, m.saldo_despues, " &
                  "COALESCE(m.referencia,'') AS referencia, COALESCE(m.observaciones,'') AS observaciones " &
                  "FROM nom_prestamos p " &
                  "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                  "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "INNER JOIN nom_prestamos_movimientos m ON m.prestamo_id = p.id " &
                  "WHERE p.fecha_prestamo BETWEEN @d AND @h " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  If(sucursalId > 0, " AND e.sucursal_id=@s ", "") & If(empleadoId > 0, " AND p.empleado_id=@e ", "") &
                  If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", " AND p.estado=@estado ") &
                  " ORDER BY empleado, p.fecha_prestamo, p.id, m.fecha_movimiento, m.id"
        ' The query's no_mov is a running sum per loan, ordered by date and then id, adding 0 for
        ' ALTA and CANCELACION and 1 for anything else: ALTA, PAGO, PAGO, CANCELACION give 0, 1,
        ' 2, 2. The inner join on movements drops loans that have no movement rows. The filters
        ' and parameters match ReportePrestamos.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If Not String.IsNullOrWhiteSpace(estado) AndAlso estado <> "TODOS" Then cmd.Parameters.AddWithValue("@estado", estado)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Préstamos agrupados por empleado (el empleado arriba; sus préstamos y los
    ''' movimientos de cada uno debajo), con una línea de TOTAL por empleado y un TOTAL
    ''' general. El rango de fechas es OPCIONAL (filtra la fecha de otorgamiento). El
    ''' "alcance" define que estados entran: VIGENTES_LIQUIDADOS, LIQUIDADOS, CANCELADOS o
    ''' TODOS; cualquier otro valor toma solo los activos. El número del movimiento se enumera
    ''' SOLO sobre pagos (Abono 1, Abono 2...).</summary>
    Public Function PrestamosPorEmpleado(alcance As String, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing,
                                         Optional sucursalId As Integer = 0, Optional empleadoId As Integer = 0) As DataTable
        Dim estados = EstadosDelAlcance((If(alcance, "")).Trim().ToUpperInvariant())
        ' The movement join is LEFT, so a loan without movements still yields one row with a NULL
        ' mov_id. The end bound is exclusive on the following day, so a loan stamped at any time
        ' on hasta is included. Ordering by employee name and then employee id keeps each
        ' employee's rows contiguous, which ArmarPrestamosPorEmpleado needs because it starts a
        ' new group whenever empleado_id changes.
        Dim sql = "SELECT p.empleado_id, e.numero_empleado AS numero, " &
                  "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                  "COALESCE(s.nombre,'') AS sucursal, p.id AS prestamo_id, p.fecha_prestamo, " &
                  "COALESCE(p.origen,'') AS origen, p.monto_total, p.monto_descuento, p.saldo_pendiente, " &
                  "p.estado, m.id AS mov_id, m.fecha_movimiento, m.tipo, m.importe, m.saldo_despues, " &
                  "COALESCE(m.referencia,'') AS referencia, COALESCE(m.observaciones,'') AS observaciones " &
                  "FROM nom_prestamos p " &
                  "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                  "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "LEFT JOIN nom_prestamos_movimientos m ON m.prestamo_id = p.id " &
                  "WHERE p.estado = ANY(@estados) " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  If(desde.HasValue, " AND p.fecha_prestamo >= @d ", "") &
                  If(hasta.HasValue, " AND p.fecha_prestamo < (@h::date + 1) ", "") &
                  If(sucursalId > 0, " AND e.sucursal_id=@s ", "") & If(empleadoId > 0, " AND p.empleado_id=@e ", "") &
                  " ORDER BY empleado, p.empleado_id, p.fecha_prestamo, p.id, m.fecha_movimiento, m.id"
        Dim crudo As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                ' The string array is sent as a PostgreSQL text array for = ANY(@estados).
                cmd.Parameters.AddWithValue("@estados", estados)
                If desde.HasValue Then cmd.Parameters.AddWithValue("@d", desde.Value.Date)
                If hasta.HasValue Then cmd.Parameters.AddWithValue("@h", hasta.Value.Date)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                crudo = NominaPos.Llenar(cmd)
            End Using
        End Using
        Return ArmarPrestamosPorEmpleado(crudo)
    End Function

    ''' <summary>
    ''' Any value not listed, including an empty string, selects only ACTIVO.
    ''' </summary>
    Private Function EstadosDelAlcance(alcance As String) As String()
        Select Case alcance
            Case "LIQUIDADOS" : Return {"LIQUIDADO"}
            Case "VIGENTES_LIQUIDADOS" : Return {"ACTIVO", "LIQUIDADO"}
            Case "CANCELADOS" : Return {"CANCELADO"}
            Case "TODOS" : Return {"ACTIVO", "LIQUIDADO", "CANCELADO"}
            Case Else : Return {"ACTIVO"}
        End Select
    End Function

    Private Function NombreEstado(estado As String) As String
        ' La base guarda ACTIVO; el reporte imprime el termino del recibo (vigente).
        Return If(estado = "ACTIVO", "VIGENTE", estado)
    End Function

    ''' <summary>
    ''' NULL or DBNull counts as 0, so the sums and the balance logic get a number for missing
    ''' values.
    ''' </summary>
    Private Function Dec(v As Object) As Decimal
        Return If(v Is Nothing OrElse IsDBNull(v), 0D, Convert.ToDecimal(v))
    End Function

    ''' <summary>
    ''' Callers pass the type uppercased. PAGO gets its running number, so the second payment reads
    ''' "Abono 2", and unknown types print as stored.
    ''' </summary>
    Private Function NombreMovimiento(tipo As String, numeroAbono As Integer) As String
        Select Case tipo
            Case "ALTA", "CARGO" : Return "Otorgado"
            Case "PAGO" : Return "Abono " & numeroAbono
            Case "CANCELADO", "CANCELACION" : Return "Cancelado"
            Case Else : Return tipo
        End Select
    End Function

    ''' <summary>Pivotea el detallado (prestamo por movimientos) a niveles 0 empleado /
    ''' 1 prestamo / 2 movimiento, con subtotal por empleado y total general.</summary>
    Private Function ArmarPrestamosPorEmpleado(crudo As DataTable) As DataTable
        ' Output rows carry nivel EMPLEADO, PRESTAMO, MOV, SUBTOTAL or TOTAL. Each level fills
        ' only its own columns and leaves the rest DBNull.
        Dim dt As New DataTable()
        For Each col In {"nivel", "numero", "empleado", "sucursal"}
            dt.Columns.Add(col, GetType(String))
        Next
        dt.Columns.Add("prestamo", GetType(Integer))
        dt.Columns.Add("otorgado", GetType(Date))
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("monto", GetType(Decimal))
        dt.Columns.Add("desc_periodo", GetType(Decimal))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("movimiento", GetType(String))
        For Each col In {"cargo", "abono", "saldo"}
            dt.Columns.Add(col, GetType(Decimal))
        Next
        dt.Columns.Add("referencia", GetType(String))
        dt.Columns.Add("observaciones", GetType(String))

        ' Grand totals across all employees; numPres and numEmp feed the TOTAL label.
        Dim grMonto As Decimal = 0 : Dim grAbono As Decimal = 0 : Dim grSaldo As Decimal = 0
        Dim numPres As Integer = 0 : Dim numEmp As Integer = 0

        ' Inferred as Object and compared with Equals against the boxed column values; Nothing
        ' means no group has started yet.
        Dim empleadoAct = Nothing
        Dim prestamoAct = Nothing
        Dim smMonto As Decimal = 0, smAbono As Decimal = 0, smSaldo As Decimal = 0
        Dim smPres As Integer = 0
        Dim numAbono As Integer = 0
        Dim empleado As String = "", numero As String = "", sucursal As String = ""

        ' Closes over the running subtotals and the current employee number, so it must run before
        ' those are reset for the next employee. It writes nothing before the first employee.
        Dim CerrarSubtotal = Sub()
                                 If empleadoAct IsNot Nothing Then
                                     Dim sub_ = dt.NewRow()
                                     sub_("nivel") = "SUBTOTAL"
                                     sub_("numero") = numero
                                     sub_("empleado") = $"Total: {smPres} prestamo(s)"
                                     sub_("monto") = smMonto
                                     sub_("abono") = smAbono
                                     sub_("saldo") = smSaldo
                                     dt.Rows.Add(sub_)
                                 End If
                             End Sub

        For Each r As DataRow In crudo.Rows
            ' A change of empleado_id closes the previous subtotal, resets the per-employee sums
            ' and writes the EMPLEADO header. This relies on the query order: rows of one employee
            ' split apart would produce repeated headers and subtotals.
            If empleadoAct Is Nothing OrElse Not empleadoAct.Equals(r("empleado_id")) Then
                CerrarSubtotal()
                empleadoAct = r("empleado_id")
                ' Clearing the loan marker makes the next row open a PRESTAMO row, even if a loan
                ' id were repeated under another employee.
                prestamoAct = Nothing
                smMonto = 0 : smAbono = 0 : smSaldo = 0 : smPres = 0
                empleado = Convert.ToString(r("empleado")) : numero = Convert.ToString(r("numero"))
                sucursal = Convert.ToString(r("sucursal"))
                numEmp += 1
                Dim fila = dt.NewRow()
                fila("nivel") = "EMPLEADO" : fila("numero") = numero : fila("empleado") = empleado : fila("sucursal") = sucursal
                dt.Rows.Add(fila)
            End If

            If prestamoAct Is Nothing OrElse Not prestamoAct.Equals(r("prestamo_id")) Then
                prestamoAct = r("prestamo_id") : numAbono = 0
                Dim estado = Convert.ToString(r("estado"))
                ' A cancelled loan counts with balance 0, in its row and in both totals, whatever
                ' saldo_pendiente holds. Other states use the stored balance, with NULL as 0.
                Dim saldo = If(estado = "CANCELADO", 0D, Dec(r("saldo_pendiente")))
                Dim pr = dt.NewRow()
                pr("nivel") = "PRESTAMO" : pr("prestamo") = r("prestamo_id") : pr("otorgado") = r("fecha_prestamo")
                pr("estado") = NombreEstado(estado) : pr("monto") = r("monto_total") : pr("desc_periodo") = r("monto_descuento")
                pr("saldo") = saldo
                pr("observaciones") = If(Convert.ToString(r("origen")) = "", "", "Origen: " & Convert.ToString(r("origen")))
                dt.Rows.Add(pr)
                ' The loan amount and balance are added once per loan, when its row opens, not
                ' once for each movement row the join returns.
                smPres += 1 : numPres += 1
                smMonto += Dec(r("monto_total")) : grMonto += Dec(r("monto_total"))
                smSaldo += saldo : grSaldo += saldo
            End If

            ' mov_id is NULL only for a loan with no movements, which then shows just its PRESTAMO
            ' row.
            If Not IsDBNull(r("mov_id")) Then
                Dim tm = Convert.ToString(r("tipo")).ToUpperInvariant()
                ' The counter is incremented before naming, so the first payment becomes "Abono
                ' 1", and it restarts with each loan.
                If tm = "PAGO" Then numAbono += 1
                Dim mv = dt.NewRow()
                mv("nivel") = "MOV" : mv("prestamo") = r("prestamo_id") : mv("fecha") = r("fecha_movimiento")
                mv("movimiento") = NombreMovimiento(tm, numAbono)
                ' Payments fill abono, ALTA and CARGO fill cargo, and other types such as
                ' cancellations show only the balance after the movement.
                Select Case tm
                    Case "PAGO" : mv("abono") = r("importe")
                    Case "ALTA", "CARGO" : mv("cargo") = r("importe")
                End Select
                mv("saldo") = r("saldo_despues") : mv("referencia") = r("referencia") : mv("observaciones") = r("observaciones")
                dt.Rows.Add(mv)
                ' Both sums sit inside the single-line If, so only payments add to the subtotal
                ' and grand total of abono: a loan with payments of 200 and 300 adds 500.
                If tm = "PAGO" Then smAbono += Dec(r("importe")) : grAbono += Dec(r("importe"))
            End If
        Next
        ' Writes the subtotal for the last employee, since no later change of empleado_id triggers
        ' it.
        CerrarSubtotal()

        ' Example label: two employees with three loans give "TOTAL: 2 empleado(s), 3
        ' prestamo(s)". With no rows, the table has only its columns.
        If numEmp > 0 Then
            Dim tot = dt.NewRow()
            tot("nivel") = "TOTAL"
            tot("empleado") = $"TOTAL: {numEmp} empleado(s), {numPres} prestamo(s)"
            tot("monto") = grMonto : tot("abono") = grAbono : tot("saldo") = grSaldo
            dt.Rows.Add(tot)
        End If

        Return dt
    End Function

    ''' <summary>Estado de cuenta de un prestamo (altas, pagos y saldo).</summary>
    Public Function ReporteEstadoCuentaPrestamo(prestamoId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The joins to the loan and the employee let the session fragment filter by the
            ' employee's branch; a loan the fragment excludes returns no rows.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT m.fecha_movimiento, m.tipo, m.importe, m.saldo_despues, " &
                "COALESCE(m.referencia,'') AS referencia, COALESCE(m.observaciones,'') AS observaciones " &
                "FROM nom_prestamos_movimientos m INNER JOIN nom_prestamos p ON p.id = m.prestamo_id " &
                "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                "WHERE m.prestamo_id=@p " & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                " ORDER BY m.fecha_movimiento, m.id", cn)
                cmd.Parameters.AddWithValue("@p", prestamoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Totales del costo de nomina por sucursal, sobre prenominas CERRADAS del rango.</summary>
    Public Function ReporteNominaPorSucursal(desde As Date, hasta As Date) As DataTable
        ' Only CERRADA pre-payrolls lying wholly inside the range count. Grouping is by branch
        ' name, and pre-payrolls without a branch fall into "(sin sucursal)". The sums add the
        ' stored header totals, and nominas counts distinct pre-payrolls.
        Dim sql = "SELECT COALESCE(s.nombre,'(sin sucursal)') AS sucursal, COUNT(DISTINCT p.id) AS nominas, " &
                  "SUM(p.empleados) AS empleados, SUM(p.total_sueldo_base) AS sueldo_base, " &
                  "SUM(p.total_bonos) AS bonos, SUM(p.total_deducciones) AS deducciones, SUM(p.total_neto) AS neto " &
                  "FROM nom_prenominas p LEFT JOIN sis_sucursales s ON s.id = p.sucursal_id " &
                  "WHERE p.estado='CERRADA' AND p.fecha_inicio >= @d AND p.fecha_fin <= @h " &
                  Sesion.FragmentoFiltroSucursales("p.sucursal_id") &
                  " GROUP BY s.nombre ORDER BY s.nombre"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@d", desde)
                cmd.Parameters.AddWithValue("@h", hasta)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Recibo completo (empleado + conceptos) de una prenomina.</summary>
    Public Function ObtenerRecibo(prenominaId As Integer, empleadoId As Integer) As ReciboNominaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim rec As ReciboNominaDTO
            ' Reads the one detail row for this pre-payroll and employee. uuid comes from a
            ' TIMBRADO stamp for that pair, or is empty, and viajes defaults to 0. The columns are
            ' read by ordinal below, so reordering the SELECT changes which field lands where.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT p.fecha_inicio, p.fecha_fin, d.empleado, d.numero, d.sucursal, d.tipo_pago, d.dias_trabajados, " &
                "d.faltas, d.retardos, d.sueldo_base, d.bonos, d.descuento_faltas, d.deducciones, d.prestamos, " &
                "d.adelantos, d.neto, COALESCE(e.puesto,''), COALESCE(e.rfc::text,''), COALESCE(e.curp::text,''), " &
                "COALESCE(e.nss,''), COALESCE((SELECT t.uuid FROM nom_fiscal_timbres t WHERE t.prenomina_id = p.id " &
                "          AND t.empleado_id = d.empleado_id AND t.estado='TIMBRADO' LIMIT 1),'') AS uuid, " &
                "COALESCE(d.viajes,0) " &
                "FROM nom_prenomina_detalle d INNER JOIN nom_prenominas p ON p.id = d.prenomina_id " &
                "LEFT JOIN nom_empleados e ON e.id = d.empleado_id " &
                "WHERE d.prenomina_id=@p AND d.empleado_id=@e", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using rd = cmd.ExecuteReader()
                    ' Without a detail row the function returns Nothing; the Using blocks still
                    ' close the reader and the connection.
                    If Not rd.Read() Then Return Nothing
                    rec = New ReciboNominaDTO() With {
                        .PrenominaId = prenominaId, .EmpleadoId = empleadoId,
                        .FechaInicio = rd.GetDateTime(0), .FechaFin = rd.GetDateTime(1),
                        .Empleado = rd.GetString(2), .Numero = NominaPos.NuloTexto(rd, 3),
                        .Sucursal = NominaPos.NuloTexto(rd, 4), .TipoPago = NominaPos.NuloTexto(rd, 5),
                        .DiasTrabajados = rd.GetInt32(6), .Faltas = rd.GetInt32(7), .Retardos = rd.GetInt32(8),
                        .SueldoBase = rd.GetDecimal(9), .Neto = rd.GetDecimal(15),
                        .Puesto = rd.GetString(16), .Rfc = rd.GetString(17),
                        .Curp = rd.GetString(18), .Nss = rd.GetString(19), .Uuid = rd.GetString(20)}
                    rec.Viajes = rd.GetDecimal(21)
                    ' Perceptions are base pay plus bonuses plus trips, and deductions are the
                    ' absence discount plus other deductions plus the loan payment plus advances:
                    ' 3000 + 400 + 200 gives 3600, and 150 + 100 + 500 + 0 gives 750. Neto is read
                    ' as stored, not recomputed from these.
                    rec.TotalPercepciones = rec.SueldoBase + rd.GetDecimal(10) + rec.Viajes
                    rec.TotalDeducciones = rd.GetDecimal(11) + rd.GetDecimal(12) + rd.GetDecimal(13) + rd.GetDecimal(14)
                    rec.DescuentoFaltas = rd.GetDecimal(11)
                    rec.OtrasDeducciones = rd.GetDecimal(12)
                    rec.Abono = rd.GetDecimal(13)
                    rec.Adelantos = rd.GetDecimal(14)
                    ' La fecha de pago del recibo es la fecha fin del periodo.
                    rec.FechaPago = rec.FechaFin
                    ' Daily pay is base pay divided by days worked, so 3000 over 6 days gives 500.
                    ' Zero days gives 0 instead of a division by zero.
                    rec.DiarioOrdinario = If(rec.DiasTrabajados > 0,
                                             Math.Round(rec.SueldoBase / rec.DiasTrabajados, 2), 0D)
                End Using
            End Using
            ' Cada concepto: percepcion (suma) o deduccion (resta); los informativos no se listan.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT concepto_id, concepto, COALESCE(tipo,''), COALESCE(origen,''), importe, " &
                "COALESCE(observacion,''), COALESCE(captura_factor,0) " &
                "FROM nom_prenomina_detalle_conceptos WHERE prenomina_id=@p AND empleado_id=@e " &
                "AND importe <> 0 ORDER BY tipo, concepto", cn)
                ' Only non-zero concept lines are read, ordered by type and then name, on the same
                ' connection as the header query.
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim cpt As New PrenominaConceptoDTO() With {
                            .ConceptoId = rd.GetInt32(0), .Concepto = rd.GetString(1), .Tipo = rd.GetString(2),
                            .Origen = rd.GetString(3), .Importe = rd.GetDecimal(4),
                            .Observacion = rd.GetString(5), .CapturaFactor = rd.GetDecimal(6)}
                        ' A concept counts as a perception when ConceptoNominaTipo.EsPercepcion
                        ' accepts its type or the type is literally PERCEPCION, ignoring case.
                        ' INFO concepts are dropped, and any other type is listed as a deduction.
                        If ConceptoNominaTipo.EsPercepcion(cpt.Tipo) OrElse cpt.Tipo.Equals("PERCEPCION", StringComparison.OrdinalIgnoreCase) Then
                            rec.Percepciones.Add(cpt)
                        ElseIf Not cpt.Tipo.Equals("INFO", StringComparison.OrdinalIgnoreCase) Then
                            rec.Deducciones.Add(cpt)
                        End If
                    End While
                End Using
            End Using
            ' The totals come from the detail row, not from these lists, so the listed concepts
            ' are shown alongside them rather than summed into them.
            Return rec
        End Using
    End Function

    ''' <summary>Entrega el PDF OFICIAL del recibo (el mismo que se timbro ante la autoridad)
    ''' cuando el recibo viene de una nomina timbrada; si no, el recibo con el formato
    ''' impreso. Solo si la prenomina es visible para el usuario.</summary>
    Public Function ObtenerReciboPdf(prenominaId As Integer, empleadoId As Integer) As Byte()
        ' The visibility check comes first, so a hidden pre-payroll yields Nothing before any
        ' stamp lookup.
        If Not OrigenDatosRecibosPos.PrenominaVisible(prenominaId) Then Return Nothing
        Dim tid = NominaFiscalPos.ObtenerTimbreDe(prenominaId, empleadoId)
        ' A positive stamp id with a non-empty stored PDF returns that PDF; a missing or empty one
        ' falls through to the printed-format PDF.
        If tid > 0 Then
            Dim pdfOficial = NominaFiscalPos.ObtenerPdfTimbre(tid)
            If pdfOficial IsNot Nothing AndAlso pdfOficial.Length > 0 Then Return pdfOficial
        End If
        Return FormatoImpresoPos.PdfReciboNomina(prenominaId, empleadoId)
    End Function

    ''' <summary>Recibo generado con la plantilla PDF fija, con el nombre, RFC y logo de la
    ''' empresa.</summary>
    Public Function ReciboPdfFijo(prenominaId As Integer, empleadoId As Integer) As Byte()
        ' Builds the receipt first and stops with Nothing when there is no detail row. The company
        ' name, RFC and logo are then read on a separate connection and passed, with the receipt,
        ' to the fixed template generator.
        Dim rec = ObtenerRecibo(prenominaId, empleadoId)
        If rec Is Nothing Then Return Nothing
        Dim nombre As String = ""
        Dim rfc As String = ""
        Dim logo() As Byte = Nothing
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            FormatoVacacionesPos.LeerEmpresa(cn, nombre, rfc, logo)
        End Using
        Return GenerarPdfReciboNomina.Generar(rec, nombre, rfc, logo)
    End Function

    ''' <summary>Empleados de una prenomina (para elegir el recibo a imprimir).</summary>
    Public Function ObtenerEmpleadosDePrenomina(prenominaId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' estado_timbre is the state of each employee's most recent stamp by id, whatever that
            ' state is, or empty when there is none; ObtenerRecibo looks only for TIMBRADO.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT d.empleado_id, d.empleado, d.numero, d.sucursal, d.neto, " &
                "COALESCE((SELECT t.estado FROM nom_fiscal_timbres t WHERE t.prenomina_id = d.prenomina_id" &
                "           AND t.empleado_id = d.empleado_id ORDER BY t.id DESC LIMIT 1),'') AS estado_timbre " &
                "FROM nom_prenomina_detalle d WHERE d.prenomina_id=@p ORDER BY d.sucursal, d.empleado", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Saldos de prestamos y adelantos por empleado que aun deben algo.</summary>
    Public Function ReporteSaldosEmpleados(Optional sucursalId As Integer = 0) As DataTable
        ' The loan balance and loan count consider ACTIVO loans, and pending advances are ACTIVO
        ' ones not yet applied. Each value defaults to 0 when the employee has none.
        Dim sql = "SELECT e.id AS empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                  "COALESCE(e.numero_empleado::text,'') AS numero, COALESCE(s.nombre,'') AS sucursal, " &
                  "COALESCE((SELECT SUM(p.saldo_pendiente) FROM nom_prestamos p WHERE p.empleado_id = e.id AND p.estado='ACTIVO'),0) AS saldo_prestamos, " &
                  "COALESCE((SELECT SUM(a.cantidad) FROM nom_adelantos a WHERE a.empleado_id = e.id AND a.estado='ACTIVO' AND NOT a.aplicado),0) AS adelantos_pendientes, " &
                  "COALESCE((SELECT COUNT(*) FROM nom_prestamos p WHERE p.empleado_id = e.id AND p.estado='ACTIVO'),0) AS prestamos_activos " &
                  "FROM nom_empleados e LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "WHERE e.activo " & If(sucursalId > 0, "AND e.sucursal_id=@s ", "") & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  " ORDER BY saldo_prestamos DESC, e.nombre"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim dt = NominaPos.Llenar(cmd)
                Dim filtrado = dt.Clone()
                ' Filtering happens after the query: only employees with a loan balance or pending
                ' advances above 0 are copied into a clone of the schema, keeping the query's
                ' order. An employee with an active loan whose balance is 0 is dropped, even
                ' though prestamos_activos counts that loan.
                For Each r As DataRow In dt.Rows
                    If Convert.ToDecimal(r("saldo_prestamos")) > 0 OrElse
                       Convert.ToDecimal(r("adelantos_pendientes")) > 0 Then filtrado.ImportRow(r)
                Next
                Return filtrado
            End Using
        End Using
    End Function

    ''' <summary>Filtro del catalogo general de empleados para los reportes: si el texto es
    ''' un numero busca por numero de nomina (parcial) o ID; si no, por nombre, apellido,
    ''' numero de nomina, CURP, RFC, puesto o telefono. Ademas aplica el filtro de sucursales
    ''' de la sesion y, opcionalmente, una sucursal concreta.</summary>
    Private Function FiltroEmpleadosGeneral(texto As String, sucursalId As Integer, incluirBajas As Boolean, cmd As Npgsql.NpgsqlCommand) As String
        ' Adds its parameters to the command it receives and returns the WHERE text, so it must be
        ' called on the command that will run, before that command executes. The text starts with
        ' "WHERE 1 = 1" so every later condition can begin with AND. It refers to the aliases e
        ' and pu, which the caller's FROM must define.
        texto = If(texto, "").Trim()
        Dim idBusqueda As Integer = 0
        ' Numeric text searches by partial employee number or exact id: "12" matches numbers such
        ' as 112 or 1203, plus the employee with id 12. Text that overflows Integer, such as
        ' eleven digits, fails TryParse and goes to the name search instead.
        Dim esNumero = texto <> "" AndAlso Integer.TryParse(texto, idBusqueda)
        Dim s = " WHERE 1 = 1 "
        If Not incluirBajas Then s &= "AND e.activo "
        If texto <> "" Then
            ' The search text is wrapped in % for a contains match with ILIKE, which ignores case.
            cmd.Parameters.AddWithValue("@texto", "%" & texto & "%")
            If esNumero Then
                cmd.Parameters.AddWithValue("@idb", idBusqueda)
                s &= "AND (e.numero_empleado::text ILIKE @texto OR e.id = @idb) "
            Else
                s &= "AND (e.nombre ILIKE @texto OR e.apellido ILIKE @texto OR e.numero_empleado::text ILIKE @texto " &
                     "OR e.curp::text ILIKE @texto OR e.rfc::text ILIKE @texto OR COALESCE(pu.descripcion, e.puesto) ILIKE @texto " &
                     "OR e.telefono ILIKE @texto) "
            End If
        End If
        s &= Sesion.FragmentoFiltroSucursales("e.sucursal_id")
        If sucursalId > 0 Then
            s &= "AND e.sucursal_id = @suc "
            cmd.Parameters.AddWithValue("@suc", sucursalId)
        End If
        Return s
    End Function

    ''' <summary>Reporte general del empleado (catalogo). Incluye secciones Generales,
    ''' Laboral/Organizacion, Checador, Datos personales, Contacto, Direccion y, con
    ''' <paramref name="verSueldos"/>, Datos financieros.</summary>
    Public Function ReporteEmpleadosGeneral(Optional texto As String = "", Optional sucursalId As Integer = 0,
                                            Optional incluirBajas As Boolean = False,
                                            Optional verSueldos As Boolean = False,
                                            Optional porConcepto As Boolean = False) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The command is created without text so FiltroEmpleadosGeneral can add its parameters
            ' first; the text is assigned once the query is complete.
            Using cmd As New Npgsql.NpgsqlCommand()
                cmd.Connection = cn
                ' antiguedad_meses is full years times 12 plus the remaining months between the
                ' hire date (or creation date) and the leaving date, the drop date or today; an
                ' interval of 2 years, 3 months and 20 days gives 27. horario is NULL when either
                ' time is NULL, because concatenating NULL in PostgreSQL yields NULL. The rest day
                ' indexes a 1-based array with +1, so 0 or NULL gives Domingo.
                Dim q = "SELECT e.id, COALESCE(e.numero_empleado::text,'') AS numero_empleado, " &
                        "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS nombre_completo, " &
                        "COALESCE(s.nombre,'') AS sucursal, COALESCE(pu.descripcion, COALESCE(e.puesto,'')) AS puesto, " &
                        "CASE WHEN e.activo THEN 'Activo' ELSE 'Baja' END AS estado, " &
                        "COALESCE(e.tipo_contrato,'') AS tipo_contrato, " &
                        "COALESCE(TRIM(COALESCE(je.nombre,'') || ' ' || COALESCE(je.apellido,'')),'') AS jefe, " &
                        "COALESCE(e.fecha_ingreso, e.fecha_alta::date) AS fecha_ingreso, " &
                        "(EXTRACT(YEAR FROM AGE(COALESCE(e.fecha_salida_laboral, e.fecha_baja::date, CURRENT_DATE), " &
                        "COALESCE(e.fecha_ingreso, e.fecha_alta::date))) * 12 + " &
                        "EXTRACT(MONTH FROM AGE(COALESCE(e.fecha_salida_laboral, e.fecha_baja::date, CURRENT_DATE), " &
                        "COALESCE(e.fecha_ingreso, e.fecha_alta::date))))::int AS antiguedad_meses, " &
                        "COALESCE(e.fecha_salida_laboral, e.fecha_baja::date) AS fecha_baja, " &
                        "TO_CHAR(e.hora_entrada,'HH24:MI') || ' - ' || TO_CHAR(e.hora_salida,'HH24:MI') AS horario, " &
                        "(ARRAY['Domingo','Lunes','Martes','Miércoles','Jueves','Viernes','Sábado'])[COALESCE(e.dia_descanso,0)+1] AS dia_descanso, " &
                        "CASE WHEN e.checa THEN 'Sí' ELSE 'No' END AS checa, " &
                        "COALESCE(e.telefono,'') AS telefono, COALESCE(e.telefono_emergencia,'') AS telefono_emergencia, " &
                        "COALESCE(e.email,'') AS email, COALESCE(e.direccion,'') AS direccion, " &
                        "COALESCE(e.curp::text,'') AS curp, COALESCE(e.rfc::text,'') AS rfc, " &
                        "COALESCE(e.nss,'') AS nss, e.fecha_nacimiento, " &
                        "EXTRACT(YEAR FROM AGE(CURRENT_DATE, e.fecha_nacimiento))::int AS edad, " &
                        "CASE e.genero WHEN 'M' THEN 'Masculino' WHEN 'F' THEN 'Femenino' ELSE '' END AS genero, " &
                        "COALESCE(e.tipo_pago,'') AS tipo_pago, COALESCE(pe.descripcion,'') AS periodo "
                ' total_percepciones adds the base salary and the tabulated bonuses, while
                ' neto_conceptos is bonuses minus deductions without the salary: salary 3000,
                ' bonuses 500 and deductions 200 give 3500 and 300. deuda is the active loan
                ' balance plus unapplied active advances.
                If verSueldos Then
                    q &= ", COALESCE(e.sueldo,0) AS sueldo, COALESCE(e.banco,'') AS banco, " &
                         "COALESCE(e.cuenta_bancaria,'') AS cuenta_bancaria, " &
                         "COALESCE(k.bonos,0) AS bonos, COALESCE(k.deducciones,0) AS deducciones, " &
                         "COALESCE(e.sueldo,0) + COALESCE(k.bonos,0) AS total_percepciones, " &
                         "COALESCE(k.bonos,0) - COALESCE(k.deducciones,0) AS neto_conceptos, " &
                         "COALESCE(pr.saldo,0) + COALESCE(ad.saldo,0) AS deuda, " &
                         "COALESCE(pr.saldo,0) AS saldo_prestamos, COALESCE(ad.saldo,0) AS saldo_adelantos "
                End If
                q &= "FROM nom_empleados e " &
                     "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                     "LEFT JOIN nom_puestos pu ON pu.id = e.puesto_id " &
                     "LEFT JOIN nom_periodos pe ON pe.id = e.periodo_id " &
                     "LEFT JOIN nom_empleados je ON je.id = e.jefe_id "
                ' Each subquery is aggregated per employee, so it joins at most one row and does
                ' not multiply employees. In the concepts subquery, types other than BONO, VIAJE
                ' and DEDUCCION add nothing.
                If verSueldos Then
                    ' Bonos y deducciones vigentes del tabulador por empleado (valor individual
                    ' sobre el valor del concepto), mas saldos de prestamos y adelantos.
                    q &= "LEFT JOIN (SELECT ec.empleado_id, " &
                         "SUM(CASE WHEN c.tipo IN ('BONO','VIAJE') THEN COALESCE(ec.valor_override, COALESCE(c.valor,0)) ELSE 0 END) AS bonos, " &
                         "SUM(CASE WHEN c.tipo = 'DEDUCCION' THEN COALESCE(ec.valor_override, COALESCE(c.valor,0)) ELSE 0 END) AS deducciones " &
                         "FROM nom_empleado_conceptos ec INNER JOIN nom_conceptos c ON c.id = ec.concepto_id " &
                         FiltroConceptosVigentes & "GROUP BY ec.empleado_id) k ON k.empleado_id = e.id " &
                         "LEFT JOIN (SELECT empleado_id, SUM(COALESCE(saldo_pendiente,0)) AS saldo FROM nom_prestamos " &
                         "WHERE estado = 'ACTIVO' GROUP BY empleado_id) pr ON pr.empleado_id = e.id " &
                         "LEFT JOIN (SELECT empleado_id, SUM(COALESCE(cantidad,0)) AS saldo FROM nom_adelantos " &
                         "WHERE estado = 'ACTIVO' AND NOT aplicado GROUP BY empleado_id) ad ON ad.empleado_id = e.id "
                End If
                ' The filter goes after the joins because it can refer to pu.
                q &= FiltroEmpleadosGeneral(texto, sucursalId, incluirBajas, cmd) & "ORDER BY e.nombre, e.apellido"
                cmd.CommandText = q
                Dim dt = NominaPos.Llenar(cmd)
                ' Antiguedad legible ("2 años 3 meses") a partir de los meses.
                dt.Columns.Add("antiguedad", GetType(String))
                For Each r As DataRow In dt.Rows
                    ' A NULL month count, for example when there is neither a hire date nor a
                    ' creation date, leaves the text empty.
                    If IsDBNull(r("antiguedad_meses")) Then
                        r("antiguedad") = ""
                    Else
                        ' Negative months clamp to 0. 27 gives "2 años 3 meses", 12 gives "1 año",
                        ' 1 gives "1 mes", and 0 gives "0 meses", because the months part is
                        ' written whenever there are no years.
                        Dim meses = Math.Max(0, Convert.ToInt32(r("antiguedad_meses")))
                        Dim anios = meses \ 12, m = meses Mod 12
                        Dim txt = ""
                        If anios > 0 Then txt = anios & If(anios = 1, " año", " años")
                        If m > 0 OrElse anios = 0 Then
                            If txt <> "" Then txt &= " "
                            txt &= m & If(m = 1, " mes", " meses")
                        End If
                        r("antiguedad") = txt
                    End If
                Next
                ' Per-concept columns are built only when salaries are shown and there is at least
                ' one row.
                If verSueldos AndAlso porConcepto AndAlso dt.Rows.Count > 0 Then
                    ' Cada concepto (bono/deduccion del tabulador) aporta una columna propia
                    ' con el valor del empleado; sin "Por concepto" se exporta el layout
                    ' general (Bonos/Deducciones/Neto).
                    Dim porId As New Dictionary(Of Integer, DataRow)
                    ' Rows are indexed by employee id so concept values can be written without
                    ' scanning the table.
                    For Each fila As DataRow In dt.Rows
                        porId(Convert.ToInt32(fila("id"))) = fila
                    Next
                    ' Uses the same search and branch filters through ReporteEmpleadosConceptos,
                    ' which opens its own connection while this one is still open.
                    Dim conceptos = ReporteEmpleadosConceptos(texto, sucursalId, incluirBajas)
                    Dim colDe As New Dictionary(Of String, String)
                    For Each rcp As DataRow In conceptos.Rows
                        Dim nom As String = Convert.ToString(rcp("concepto")).Trim()
                        If nom = "" Then Continue For
                        Dim col As String = Nothing
                        ' Each distinct trimmed concept name gets one column, named "cpt|" plus
                        ' the name and a bonus or deduction suffix chosen by the type of the first
                        ' row seen. The column starts at 0 for every employee, so those without
                        ' the concept show 0.
                        If Not colDe.TryGetValue(nom, col) Then
                            col = "cpt|" & nom & If(ConceptoNominaTipo.EsPercepcion(Convert.ToString(rcp("tipo"))), " (bono)", " (deducción)")
                            colDe(nom) = col
                            dt.Columns.Add(col, GetType(Decimal))
                            For Each fila As DataRow In dt.Rows
                                fila(col) = 0D
                            Next
                        End If
                        Dim fila2 As DataRow = Nothing
                        ' Concept rows for employees not in this table are ignored. If a name
                        ' appears in several rows for one employee, the last row read wins.
                        If porId.TryGetValue(Convert.ToInt32(rcp("empleado_id")), fila2) Then
                            fila2(col) = Convert.ToDecimal(rcp("importe"))
                        End If
                    Next
                End If
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>Total de empleados que cumplen el filtro general (para la pantalla).</summary>
    Public Function ContarEmpleadosGeneral(Optional sucursalId As Integer = 0, Optional incluirBajas As Boolean = False) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand()
                cmd.Connection = cn
                ' The search text is empty, so only the active flag, the session fragment and the
                ' branch filter apply.
                Dim filtro = FiltroEmpleadosGeneral("", sucursalId, incluirBajas, cmd)
                ' The puestos join supplies the pu alias the shared filter is written against. It
                ' joins on the employee's single puesto_id, so it does not change the count.
                cmd.CommandText = "SELECT COUNT(*) FROM nom_empleados e LEFT JOIN nom_puestos pu ON pu.id = e.puesto_id" & filtro
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>Conceptos (bonos/deducciones del tabulador) asignados a cada empleado, para
    ''' los totales y el detalle del reporte "Empleados — conceptos". Aplica la misma
    ''' busqueda y el filtro de sucursal que el reporte general. Solo cuenta asignaciones
    ''' vigentes (activas y dentro de fecha); el importe considera el valor individual
    ''' (override) sobre el valor default del concepto.</summary>
    Public Function ReporteEmpleadosConceptos(Optional texto As String = "", Optional sucursalId As Integer = 0,
                                              Optional incluirBajas As Boolean = False) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand()
                cmd.Connection = cn
                ' The filter is built before the query text so its parameters are already on the
                ' command. The validity conditions that follow begin with AND because the filter
                ' already opened WHERE, and they are the same conditions as
                ' FiltroConceptosVigentes.
                Dim filtro = FiltroEmpleadosGeneral(texto, sucursalId, incluirBajas, cmd)
                ' Sums per employee, concept name, type and calculation type, taking the override
                ' over the concept value. BONO and VIAJE rows sort before the rest.
                Dim q = "SELECT ec.empleado_id, c.nombre AS concepto, COALESCE(c.tipo,'') AS tipo, " &
                        "COALESCE(c.tipo_calculo,'') AS tipo_calculo, " &
                        "SUM(COALESCE(ec.valor_override, COALESCE(c.valor,0))) AS importe " &
                        "FROM nom_empleado_conceptos ec " &
                        "INNER JOIN nom_conceptos c ON c.id = ec.concepto_id " &
                        "INNER JOIN nom_empleados e ON e.id = ec.empleado_id " &
                        "LEFT JOIN nom_puestos pu ON pu.id = e.puesto_id " & filtro &
                        "AND COALESCE(ec.activo,TRUE) AND COALESCE(c.activo,TRUE) " &
                        "AND (ec.fecha_inicio IS NULL OR ec.fecha_inicio <= CURRENT_DATE) " &
                        "AND (ec.fecha_fin IS NULL OR ec.fecha_fin >= CURRENT_DATE) " &
                        "GROUP BY ec.empleado_id, c.nombre, c.tipo, c.tipo_calculo " &
                        "ORDER BY CASE WHEN c.tipo IN ('BONO','VIAJE') THEN 0 ELSE 1 END, c.nombre"
                cmd.CommandText = q
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Plantilla de personal por sucursal y puesto.</summary>
    Public Function ReportePlantilla(Optional sucursalId As Integer = 0, Optional verSueldos As Boolean = False) As DataTable
        ' Rows are per branch name and position label: the catalog description, else the free-text
        ' position when it is not empty, else "(sin puesto)". The GROUP BY repeats that
        ' expression. The salary columns exist only with verSueldos, so the table's column set
        ' depends on it. checan and checan_movil count only true flags.
        Dim sql = "SELECT COALESCE(s.nombre,'(sin sucursal)') AS sucursal, " &
                  "COALESCE(p.descripcion, NULLIF(e.puesto,''), '(sin puesto)') AS puesto, COUNT(*) AS empleados, " &
                  If(verSueldos, "SUM(e.sueldo) AS suma_sueldos, ROUND(AVG(e.sueldo),2) AS sueldo_promedio, ", "") &
                  "COUNT(*) FILTER (WHERE e.checa) AS checan, COUNT(*) FILTER (WHERE e.checa_movil) AS checan_movil " &
                  "FROM nom_empleados e LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                  "LEFT JOIN nom_puestos p ON p.id = e.puesto_id " &
                  "WHERE e.activo " & If(sucursalId > 0, "AND e.sucursal_id=@s ", "") & Sesion.FragmentoFiltroSucursales("e.sucursal_id") &
                  " GROUP BY s.nombre, COALESCE(p.descripcion, NULLIF(e.puesto,''), '(sin puesto)') ORDER BY s.nombre, puesto"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

End Module
