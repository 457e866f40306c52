' Builds a ready-to-display attendance table with one row per employee and day, from clock punches
' stored in PostgreSQL. ObtenerChecadasPorEmpleado loads the selected employees, their punches in
' the date range, daily branch openings, opening managers and holidays over one connection. It
' then walks every employee across every date, computing that day's arrival limit and entry
' cutoff. Days with punches get an arrival state and punch details, and past working days without
' punches become FALTA or FESTIVO. When lunch or exit validation is on, the day's punch times go
' through ClasificarDia, which first merges near-duplicate punches with AgruparMarcas.
Option Strict On
Option Explicit On

Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Checadas POR EMPLEADO: vista plana dia-por-dia con todas las
''' marcas del empleado (sin unificar por sucursal).
'''
''' Cada dia: si hay marcas se muestra la checada (hora de entrada, salida y,
''' si se valida, la comida; si la comida no tiene regreso -> "Comida sin regreso");
''' si no hay marcas el dia habil queda en FALTA o FESTIVO.
'''
''' Marcas cercanas (hasta 3 min) se tratan como UNA sola (doble marca).
''' chk_checadas.empleado_id es la clave de union; si falta, se usa
''' checada.numero_checada contra empleado.numero_empleado.
''' </summary>
Public Module ChecadasEmpleadoPos

    ''' <summary>Marcas separadas por hasta esto son la misma, doble marca.</summary>
    Public Const MinutosMismaMarca As Integer = 3

    ''' <summary>Resultado de clasificar el dia de un empleado.</summary>
    Public Class JornadaDelDia
        Public Property TieneEntrada As Boolean
        Public Property Entrada As TimeSpan
        Public Property TieneSalida As Boolean
        Public Property Salida As TimeSpan
        Public Property TieneComida As Boolean
        Public Property ComidaIncompleta As Boolean
        Public Property ComidaSale As TimeSpan
        Public Property ComidaRegresa As TimeSpan
        Public Property ComidaMinutos As Integer
        Public Property ComidaExcedida As Boolean
        Public Property MinutosExcedidos As Integer
        Public Property SalidaAnticipada As Boolean
        Public Property MinutosAnticipados As Integer
        ''' <summary>
        ''' Only one message is reported, in priority order: exceeded lunch, then early exit, then
        ''' lunch without return, then complete lunch. A day with both an exceeded lunch and an
        ''' early exit shows only the lunch message, and a day with no lunch data gives an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property Estado As String
            Get
                If ComidaExcedida Then Return "Comida +" & MinutosExcedidos & " min"
                If SalidaAnticipada Then Return "Salio " & MinutosAnticipados & " min antes"
                If ComidaIncompleta Then Return "Comida sin regreso"
                If TieneComida Then Return "Completa"
                Return ""
            End Get
        End Property
    End Class

    ''' <summary>Configuracion de jornada del empleado (fallback a sucursal).</summary>
    Public Class ConfigJornada
        Public Property LimiteLlegada As TimeSpan
        Public Property EntradaValidaMin As Integer
        Public Property ValidaSalida As Boolean
        Public Property HoraSalida As TimeSpan
        Public Property SalidaToleranciaMin As Integer
        Public Property ValidaComida As Boolean
        Public Property ComidaMinutos As Integer
        Public Property ComidaToleranciaMin As Integer
    End Class

    ''' <summary>Una marca al detalle del dia.</summary>
    Private Class MarcaDia
        Public Property Hora As TimeSpan
        Public Property Reloj As String
        Public Property SucursalReloj As String
        Public Property TipoMarca As Integer
        Public Property Descarga As Object
        Public Property Origen As String
    End Class

    ''' <summary>
    ''' Agrupa marcas que estan a lo sumo MinutosMismaMarca entre si
    ''' (doble marca) y devuelve la lista de horas ya agrupadas, ordenadas.
    ''' </summary>
    Public Function AgruparMarcas(marcas As IEnumerable(Of TimeSpan)) As List(Of TimeSpan)
        ' Sorting first is required because each time is compared only against the last kept time.
        ' An empty input returns an empty list.
        Dim ordenadas As List(Of TimeSpan) = marcas.OrderBy(Function(m) m).ToList()
        Dim resultado As New List(Of TimeSpan)
        For Each h As TimeSpan In ordenadas
            ' The gap is measured from the last kept time, not the previous raw one. For example,
            ' 8:00, 8:02, 8:04, 8:06 yields [8:00, 8:04]: 8:02 is 2 minutes after 8:00, 8:04 is 4,
            ' and 8:06 is 2 after 8:04. A gap of exactly 3 minutes still counts as the same punch.
            If resultado.Count = 0 OrElse (h - resultado(resultado.Count - 1)).TotalMinutes > MinutosMismaMarca Then
                resultado.Add(h)
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Clasifica las marcas (ya agrupadas) de un dia segun la configuracion.
    ''' Regla: si se valida la comida, la primera y la ultima de las marcas
    ''' entre entrada y salida son la salida y el regreso de comida; con una
    ''' sola marca intermedia la comida queda sin regreso.
    ''' </summary>
    Public Function ClasificarDia(marcas As IEnumerable(Of TimeSpan), cfg As ConfigJornada) As JornadaDelDia
        Dim r As New JornadaDelDia()
        ' Grouping happens here, so callers pass raw punch times.
        Dim h As List(Of TimeSpan) = AgruparMarcas(marcas)
        If h.Count = 0 Then Return r

        ' Entrada: primera marca si no rebasa el limite (+ entrada valida).
        Dim limiteEntrada As TimeSpan = cfg.LimiteLlegada + TimeSpan.FromMinutes(Math.Max(0, cfg.EntradaValidaMin))
        Dim primera As TimeSpan = h(0)
        Dim ultima As TimeSpan = h(h.Count - 1)
        ' With a single punch, exactly one of entry or exit is set: 8:00 counts as entry, while
        ' 9:00 against an 8:40 cutoff counts as exit.
        If primera <= limiteEntrada Then
            r.TieneEntrada = True
            r.Entrada = primera
        End If
        ' Salida: ultima marca si queda despues del limite de entrada.
        If ultima > limiteEntrada Then
            r.TieneSalida = True
            r.Salida = ultima
        End If

        ' Marcas intermedias (entre entrada y salida).
        Dim idx As New List(Of Integer)
        For i As Integer = 0 To h.Count - 1 : idx.Add(i) : Next
        ' Remove works by value here, and the values equal the positions 0..n-1. With a single
        ' punch, entry and exit both refer to index 0, and removing it once leaves no
        ' intermediates.
        If r.TieneEntrada Then idx.Remove(0)
        If r.TieneSalida Then idx.Remove(h.Count - 1)
        Dim intermedias As List(Of TimeSpan) = idx.Select(Function(i) h(i)).ToList()

        ' With three or more intermediates, only the first and last are used and the middle ones
        ' are ignored. Example: 8:00, 13:00, 13:45, 17:00 with an 8:40 cutoff gives entry 8:00,
        ' exit 17:00 and lunch 13:00 to 13:45.
        If cfg.ValidaComida AndAlso intermedias.Count > 0 Then
            ' La primera intermedia es la salida a comer y la ultima el regreso.
            If intermedias.Count = 1 Then
                r.ComidaIncompleta = True
                r.ComidaSale = intermedias(0)
            Else
                r.TieneComida = True
                r.ComidaSale = intermedias(0)
                r.ComidaRegresa = intermedias(intermedias.Count - 1)
                ' CInt rounds fractional minutes to the nearest integer, with ties going to even.
                r.ComidaMinutos = CInt((r.ComidaRegresa - r.ComidaSale).TotalMinutes)
                Dim permitido As Integer = cfg.ComidaMinutos + cfg.ComidaToleranciaMin
                If r.ComidaMinutos > permitido Then
                    r.ComidaExcedida = True
                    ' The excess is counted from the base lunch time, not from the tolerance. With
                    ' 30 base minutes and 5 of tolerance, a 45-minute lunch exceeds 35 and reports
                    ' 15 minutes.
                    r.MinutosExcedidos = r.ComidaMinutos - cfg.ComidaMinutos
                End If
            End If
        End If

        ' Salida anticipada (independiente de la comida).
        If cfg.ValidaSalida AndAlso r.TieneSalida AndAlso cfg.HoraSalida > TimeSpan.Zero _
           AndAlso r.Salida < cfg.HoraSalida - TimeSpan.FromMinutes(cfg.SalidaToleranciaMin) Then
            ' A HoraSalida of zero disables the check. Example: HoraSalida 18:00 with 10 minutes
            ' of tolerance gives a threshold of 17:50. An exit at 17:45 is early and reports 15
            ' minutes, counted from 18:00, while 17:55 is not early.
            r.SalidaAnticipada = True
            r.MinutosAnticipados = CInt((cfg.HoraSalida - r.Salida).TotalMinutes)
        End If

        Return r
    End Function

    ' ============================================================
    '   Capa SQL: vista por empleado
    ' ============================================================

    Private Function Hms(t As TimeSpan) As String
        ' Adding the span to a fixed date lets the HH format be used. A span of 24 hours or more
        ' would roll over and show the wrapped hour.
        Return (New Date(2000, 1, 1).Add(t)).ToString("HH:mm:ss")
    End Function
    Private Function Hm(t As TimeSpan) As String
        Return (New Date(2000, 1, 1).Add(t)).ToString("HH:mm")
    End Function
    ''' <summary>
    ''' Accepts a TimeSpan as Npgsql returns for time columns, a Date (its time of day), or a
    ''' parseable string. Null, DBNull or unparseable input returns the default, which allows the
    ''' nested fallbacks used later.
    ''' </summary>
    Private Function Tiempo(v As Object, porDefecto As TimeSpan) As TimeSpan
        If v Is Nothing OrElse v Is DBNull.Value Then Return porDefecto
        If TypeOf v Is TimeSpan Then Return DirectCast(v, TimeSpan)
        If TypeOf v Is Date Then Return CDate(v).TimeOfDay
        Dim out As TimeSpan
        If TimeSpan.TryParse(v.ToString(), out) Then Return out
        Return porDefecto
    End Function
    ''' <summary>
    ''' Only null and DBNull fall back to the default. Any other value goes straight to
    ''' Convert.ToInt32, which throws on non-numeric input.
    ''' </summary>
    Private Function Entero(v As Object, porDefecto As Integer) As Integer
        If v Is Nothing OrElse v Is DBNull.Value Then Return porDefecto
        Return Convert.ToInt32(v)
    End Function
    ''' <summary>
    ''' Null means false, so an employee with no branch config row has lunch and exit validation
    ''' off.
    ''' </summary>
    Private Function Verdad(v As Object) As Boolean
        If v Is Nothing OrElse v Is DBNull.Value Then Return False
        Return Convert.ToBoolean(v)
    End Function

    ''' <summary>
    ''' Devuelve un DataTable LISTO PARA MOSTRAR con una fila por empleado
    ''' y por dia, con sus marcas del rango (solo empleados activos que checan).
    ''' estadoFiltro: "" o "TODOS" sin filtro; "EN_TIEMPO", "DENTRO_TOLERANCIA",
    ''' "TARDE", "SIN_ENTRADA", "FALTA", "FESTIVO" acotan por estado_filtro.
    ''' </summary>
    Public Function ObtenerChecadasPorEmpleado(sucursalId As Integer, empleadoId As Integer,
                                               desde As Date, hasta As Date,
                                               Optional estadoFiltro As String = "") As DataTable

        ' Only the date parts are compared, so time components of the arguments never affect the
        ' range.
        If desde.Date > hasta.Date Then Throw New ArgumentException("La fecha inicial no puede ser mayor a la fecha final.")

        ' The output table is a clone of this schema, so callers get these columns even when there
        ' are no rows.
        Dim dt As New DataTable("checadas_empleado")
        dt.Columns.Add("id_empleado", GetType(Integer))
        dt.Columns.Add("id_sucursal", GetType(Integer))
        dt.Columns.Add("numero_empleado", GetType(String))
        dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("empleado", GetType(String))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("hora", GetType(String))
        dt.Columns.Add("comida_sale", GetType(String))
        dt.Columns.Add("comida_regresa", GetType(String))
        dt.Columns.Add("comida_min", GetType(Integer))
        dt.Columns.Add("hora_salida", GetType(String))
        dt.Columns.Add("estado_jornada", GetType(String))
        dt.Columns.Add("hora_apertura", GetType(String))
        dt.Columns.Add("limite_checar", GetType(String))
        dt.Columns.Add("tope_entrada", GetType(String))
        dt.Columns.Add("estado_llegada", GetType(String))
        dt.Columns.Add("estado_filtro", GetType(String))
        dt.Columns.Add("reloj", GetType(String))
        dt.Columns.Add("sucursal_reloj", GetType(String))
        dt.Columns.Add("tipo_marca", GetType(Integer))
        dt.Columns.Add("fecha_descarga", GetType(Date))
        dt.Columns.Add("origen", GetType(String))

        ' Truncated to midnight. The punch query uses a half-open range ending the day after
        ' hastaF.
        Dim desdeF As Date = desde.Date
        Dim hastaF As Date = hasta.Date

        ' Every query below shares this one connection, which is disposed when the Using block
        ' ends.
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()

            ' 1) Empleados (universo): todos los activos que checan.
            Dim sqlEmp As String =
                "SELECT e.id, COALESCE(e.numero_empleado::text,'') AS numero, " &
                "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                "COALESCE(e.sucursal_id,0) AS sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
                "e.hora_entrada AS emp_entrada, e.dia_descanso, e.tolerancia_min, " &
                "c.hora_entrada AS cfg_entrada, c.tiempo_retardo, c.apertura_tolerancia_min, c.entrada_valida_min, " &
                "c.valida_salida, c.hora_salida, c.salida_tolerancia_min, c.valida_comida, c.comida_minutos, c.comida_tolerancia_min " &
                "FROM nom_empleados e " &
                "LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
                "LEFT JOIN nom_sucursal_config c ON c.sucursal_id = e.sucursal_id " &
                "WHERE e.activo AND e.checa AND COALESCE(e.tipo_empleado_checada_id,2) = 2 " &
                (If(empleadoId > 0, "AND e.id=@e ", "") &
                If(sucursalId > 0, "AND e.sucursal_id=@s ", "") &
                Sesion.FragmentoFiltroSucursales("e.sucursal_id"))

            ' LEFT JOINs keep employees with no branch or no branch config; their null columns
            ' later take defaults. Each parameter is added only when its fragment was appended, so
            ' names and placeholders stay in step.
            Dim tEmp As DataTable
            Using cmd As New NpgsqlCommand(sqlEmp, conn)
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                tEmp = NominaPos.Llenar(cmd)
            End Using
            ' With no employees, the empty table is returned with its full schema and no further
            ' queries run.
            If tEmp.Rows.Count = 0 Then Return dt

            ' 2) Catalogo empleados y mapa numero->empleado.
            Dim ids As New List(Of Integer)
            ' Employees with an empty number go into ids only, so punches without empleado_id can
            ' never be matched to them.
            Dim nums As New List(Of String)
            Dim porId As New Dictionary(Of Integer, DataRow)
            Dim porNum As New Dictionary(Of String, DataRow)
            ' Employees without a branch contribute 0 here and in the opening lookups.
            Dim sucIds As New HashSet(Of Integer)
            For Each er As DataRow In tEmp.Rows
                Dim id As Integer = Convert.ToInt32(er("id"))
                ids.Add(id) : porId(id) = er
                Dim num As String = er("numero").ToString().Trim()
                ' If two employees share a number, the later row wins in porNum, so number-only
                ' punches go to that employee.
                If num <> "" Then nums.Add(num) : porNum(num) = er
                sucIds.Add(Convert.ToInt32(er("sucursal_id")))
            Next

            ' 3) Checadas del rango (por empleado_id o por numero_checada como fallback).
            Dim marcasPorEmpDia As New Dictionary(Of (Integer, Date), List(Of MarcaDia))
            ' Punches with empleado_id match by id. Those without it match by their trimmed
            ' number, resolved below through porNum. The results are grouped by employee and
            ' calendar day.
            Dim sqlC As String =
                "SELECT c.empleado_id, TRIM(COALESCE(c.numero_checada::text,'')) AS numero, c.fecha_hora, " &
                "COALESCE(c.tipo_marca,0) AS tipo_marca, COALESCE(r.nombre,'') AS reloj, COALESCE(sr.nombre,'') AS sucursal_reloj, " &
                "c.fecha_descarga, COALESCE(c.origen_registro,'') AS origen " &
                "FROM chk_checadas c " &
                "LEFT JOIN chk_relojes r ON r.id = c.reloj_id " &
                "LEFT JOIN sis_sucursales sr ON sr.id = c.sucursal_reloj_id " &
                "WHERE c.fecha_hora >= @d0 AND c.fecha_hora < @d1 " &
                "AND (c.empleado_id = ANY(@ids) OR (c.empleado_id IS NULL AND TRIM(COALESCE(c.numero_checada::text,'')) = ANY(@nums))) " &
                "ORDER BY c.fecha_hora"
            Using cmd As New NpgsqlCommand(sqlC, conn)
                cmd.Parameters.AddWithValue("@d0", desdeF)
                ' The exclusive upper bound of the next midnight includes every punch on the last
                ' day.
                cmd.Parameters.AddWithValue("@d1", hastaF.AddDays(1))
                cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                cmd.Parameters.AddWithValue("@nums", nums.ToArray())
                Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While rd.Read()
                        Dim empId As Integer
                        If Not rd.IsDBNull(0) Then
                            empId = rd.GetInt32(0)
                        Else
                            ' Number-only punches whose number is not in the map are skipped.
                            Dim num As String = rd.GetString(1)
                            If Not porNum.ContainsKey(num) Then Continue While
                            empId = Convert.ToInt32(porNum(num)("id"))
                        End If
                        ' The calendar date of the timestamp decides the day, so a punch after
                        ' midnight belongs to the next day's row.
                        Dim fechaHora As Date = rd.GetDateTime(2)
                        Dim k = (empId, fechaHora.Date)
                        If Not marcasPorEmpDia.ContainsKey(k) Then marcasPorEmpDia(k) = New List(Of MarcaDia)
                        marcasPorEmpDia(k).Add(New MarcaDia With {
                            .Hora = fechaHora.TimeOfDay,
                            .TipoMarca = Convert.ToInt32(rd.GetValue(3)),
                            .Reloj = rd.GetString(4),
                            .SucursalReloj = rd.GetString(5),
                            .Descarga = If(rd.IsDBNull(6), CType(Nothing, Object), rd.GetDateTime(6)),
                            .Origen = rd.GetString(7)
                        })
                    End While
                End Using
            End Using

            ' 4) Aperturas, encargados y festivos.
            Dim aperturasPorSucDia As New Dictionary(Of (Integer, Date), TimeSpan)
            ' Rows with a null opening time are excluded. If a branch has several rows for one
            ' date, the last one read wins.
            Using cmd As New NpgsqlCommand("SELECT sucursal_id, fecha, hora_apertura FROM chk_aperturas_diarias WHERE fecha BETWEEN @d AND @h AND hora_apertura IS NOT NULL AND sucursal_id = ANY(@ss)", conn)
                cmd.Parameters.AddWithValue("@d", desdeF)
                cmd.Parameters.AddWithValue("@h", hastaF)
                cmd.Parameters.AddWithValue("@ss", sucIds.ToArray())
                Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While rd.Read()
                        aperturasPorSucDia((rd.GetInt32(0), rd.GetDateTime(1).Date)) = Tiempo(rd.GetValue(2), TimeSpan.Zero)
                    End While
                End Using
            End Using
            Dim encargados As New HashSet(Of (Integer, Integer))
            ' Active opening managers per branch. They keep the normal arrival limit even when the
            ' branch opens late.
            Using cmd As New NpgsqlCommand("SELECT sucursal_id, empleado_id FROM chk_encargados_apertura WHERE activo AND sucursal_id = ANY(@ss)", conn)
                cmd.Parameters.AddWithValue("@ss", sucIds.ToArray())
                Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While rd.Read()
                        encargados.Add((rd.GetInt32(0), rd.GetInt32(1)))
                    End While
                End Using
            End Using
            ' Holidays keyed by date, with an optional name used in the row label.
            Dim festivosPorFecha As Dictionary(Of Date, String) = DiasFestivosPos.CargarFestivos(conn, Nothing, desdeF, hastaF)

            ' 5) Armar UNA fila por empleado-dia.
            Dim hoyD As Date = Date.Today
            ' Days without punches are emitted only up to today, so future dates in the range
            ' produce no FALTA rows.
            Dim limiteF As Date = If(hastaF < hoyD, hastaF, hoyD)
            For Each emp As DataRow In tEmp.Rows
                Dim empId As Integer = Convert.ToInt32(emp("id"))
                Dim sucId As Integer = Convert.ToInt32(emp("sucursal_id"))
                ' Entry time precedence: the employee's own time, then the branch config, then
                ' 7:30.
                Dim llegadaEmp As TimeSpan = Tiempo(emp("emp_entrada"), Tiempo(emp("cfg_entrada"), New TimeSpan(7, 30, 0)))
                ' Tolerance precedence is reversed: the branch's tiempo_retardo first, then the
                ' employee's tolerancia_min, then 10 minutes.
                Dim tolerancia As Integer = Entero(emp("tiempo_retardo"), Entero(emp("tolerancia_min"), 10))
                Dim toleranciaApertura As Integer = Entero(emp("apertura_tolerancia_min"), 15)
                Dim entradaValidaMin As Integer = Entero(emp("entrada_valida_min"), 30)
                ' The default -1 never equals a DayOfWeek value (0 to 6), so such an employee has
                ' no rest day.
                Dim descansoDow As Integer = Entero(emp("dia_descanso"), -1)
                Dim esEncargado As Boolean = encargados.Contains((sucId, empId))

                ' One object serves every day of this employee. LimiteLlegada is overwritten each
                ' day before ClasificarDia uses it.
                Dim cfg As New ConfigJornada With {
                    .EntradaValidaMin = entradaValidaMin,
                    .ValidaSalida = Verdad(emp("valida_salida")),
                    .HoraSalida = Tiempo(emp("hora_salida"), TimeSpan.Zero),
                    .SalidaToleranciaMin = Entero(emp("salida_tolerancia_min"), 10),
                    .ValidaComida = Verdad(emp("valida_comida")),
                    .ComidaMinutos = Entero(emp("comida_minutos"), 30),
                    .ComidaToleranciaMin = Entero(emp("comida_tolerancia_min"), 5)
                }

                Dim d As Date = desdeF
                While d <= hastaF
                    ' Limite de llegada del dia, calculado para todos,
                    ' no solo para los que tienen marca.
                    Dim limiteBase As TimeSpan = llegadaEmp + TimeSpan.FromMinutes(tolerancia)
                    ' Example: entry 8:00 plus 10 minutes of tolerance gives a base of 8:10.
                    Dim limiteCalc As TimeSpan = limiteBase
                    Dim tieneApertura As Boolean = False
                    Dim apTs As TimeSpan
                    If aperturasPorSucDia.TryGetValue((sucId, d), apTs) Then
                        tieneApertura = True
                        ' A non-manager at a branch that opened at 8:20 (at or after 8:10) gets
                        ' 8:20 plus 15, so 8:35. An earlier opening, or a manager, keeps 8:10.
                        If Not esEncargado AndAlso apTs >= limiteBase Then limiteCalc = apTs + TimeSpan.FromMinutes(toleranciaApertura)
                    End If
                    ' The entry cutoff adds the valid-entry window, for example 8:35 plus 30 gives
                    ' 9:05. Punches after it are not treated as entry.
                    Dim topeEntrada As TimeSpan = limiteCalc + TimeSpan.FromMinutes(entradaValidaMin)

                    ' The row is created detached, and it is discarded when neither branch below
                    ' adds it (a future day or a rest day without punches).
                    Dim r As DataRow = dt.NewRow()
                    r("id_empleado") = empId
                    r("id_sucursal") = sucId
                    r("numero_empleado") = emp("numero").ToString()
                    r("sucursal") = emp("sucursal").ToString()
                    r("empleado") = emp("empleado").ToString()
                    r("fecha") = d
                    r("hora_apertura") = If(tieneApertura, Hms(apTs), "")
                    r("limite_checar") = Hm(limiteCalc)
                    r("tope_entrada") = Hm(topeEntrada)

                    Dim marcasDia As List(Of MarcaDia) = Nothing
                    If marcasPorEmpDia.TryGetValue((empId, d), marcasDia) Then
                        ' Arrival state uses the first raw punch without grouping. Grouping only
                        ' happens inside ClasificarDia.
                        marcasDia = marcasDia.OrderBy(Function(m) m.Hora).ToList()
                        Dim primeraHora As TimeSpan = marcasDia(0).Hora
                        Dim ultimaHora As TimeSpan = marcasDia(marcasDia.Count - 1).Hora
                        Dim est As String, estLong As String
                        ' With entry 8:00, limit 8:10 and cutoff 8:40: 7:58 is EN_TIEMPO, 8:05 is
                        ' DENTRO_TOLERANCIA, 8:25 is TARDE and 8:45 is SIN_ENTRADA.
                        If primeraHora > topeEntrada Then
                            est = "SIN_ENTRADA" : estLong = "Sin entrada"
                        ElseIf primeraHora <= llegadaEmp Then
                            est = "EN_TIEMPO" : estLong = "En tiempo"
                        ElseIf primeraHora <= limiteCalc Then
                            est = "DENTRO_TOLERANCIA" : estLong = "Dentro tolerancia"
                        Else
                            est = "TARDE" : estLong = "Tarde"
                        End If
                        ' A single punch before the cutoff fills hora and leaves hora_salida
                        ' empty. One after the cutoff does the reverse.
                        r("hora") = If(primeraHora <= topeEntrada, Hms(primeraHora), "")
                        r("hora_salida") = If(ultimaHora > topeEntrada, Hms(ultimaHora), "")
                        r("estado_llegada") = estLong
                        r("estado_filtro") = est

                        ' Metadatos de la primera marca (reloj, descarga, origen).
                        r("reloj") = marcasDia(0).Reloj
                        r("sucursal_reloj") = marcasDia(0).SucursalReloj
                        r("tipo_marca") = marcasDia(0).TipoMarca
                        If marcasDia(0).Descarga IsNot Nothing Then r("fecha_descarga") = marcasDia(0).Descarga
                        ' The comparison is case-insensitive, and any value other than MOVIL is
                        ' shown as Reloj.
                        r("origen") = If(marcasDia(0).Origen.ToUpperInvariant = "MOVIL", "Movil", "Reloj")

                        If cfg.ValidaComida OrElse cfg.ValidaSalida Then
                            ' ClasificarDia adds EntradaValidaMin to this limit, which reproduces
                            ' topeEntrada. Its entry and exit therefore agree with hora and
                            ' hora_salida above.
                            cfg.LimiteLlegada = limiteCalc
                            Dim jornada As JornadaDelDia = ClasificarDia(marcasDia.Select(Function(m) m.Hora), cfg)
                            If jornada.TieneComida OrElse jornada.ComidaIncompleta Then r("comida_sale") = Hms(jornada.ComidaSale)
                            If jornada.TieneComida Then
                                r("comida_regresa") = Hms(jornada.ComidaRegresa)
                                r("comida_min") = jornada.ComidaMinutos
                            End If
                            ' Without lunch or exit validation the jornada columns stay DBNull.
                            r("estado_jornada") = jornada.Estado
                        End If
                        dt.Rows.Add(r)
                    ElseIf d <= limiteF AndAlso CInt(d.DayOfWeek) <> descansoDow Then
                        ' Dia habil pasado o hoy: sin marcas.
                        Dim nombreFest As String = Nothing
                        ' A holiday takes precedence over FALTA. A blank holiday name gives the
                        ' plain label.
                        If festivosPorFecha.TryGetValue(d, nombreFest) Then
                            r("estado_filtro") = "FESTIVO"
                            r("estado_llegada") = If(String.IsNullOrWhiteSpace(nombreFest), "Festivo", "Festivo (" & nombreFest & ")")
                        Else
                            r("estado_filtro") = "FALTA"
                            r("estado_llegada") = "Falta"
                        End If
                        ' Rest days without punches produce no row at all.
                        dt.Rows.Add(r)
                    End If
                    ' The day loop runs inclusive to hastaF for every employee, so rows with
                    ' punches can fall on future dates or rest days.
                    d = d.AddDays(1)
                End While
            Next
        End Using

        ' Filtro de estado + orden fecha desc / sucursal / empleado.
        Dim f As String = If(estadoFiltro, "").Trim().ToUpperInvariant()
        ' The filter is trimmed and upper-cased, and Nothing counts as empty. It must match
        ' estado_filtro exactly, so an unknown value returns an empty table.
        Dim seleccion As IEnumerable(Of DataRow) = dt.AsEnumerable()
        If f <> "" AndAlso f <> "TODOS" Then
            seleccion = seleccion.Where(Function(r) r("estado_filtro").ToString() = f)
        End If
        ' Sorted by date descending, then branch name, then employee name, using the default
        ' string comparison.
        Dim ordenado = seleccion.OrderByDescending(Function(r) Convert.ToDateTime(r("fecha"))).ThenBy(Function(r) r("sucursal").ToString()).ThenBy(Function(r) r("empleado").ToString()).ToList()
        ' Clone copies only the schema. ImportRow then copies the filtered rows into the new table
        ' in sorted order.
        Dim salida As DataTable = dt.Clone()
        For Each r As DataRow In ordenado
            salida.ImportRow(r)
        Next
        Return salida
    End Function

End Module
