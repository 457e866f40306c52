Imports Npgsql

Partial Public Module NominaPrenominaPos


#Region "Asistencia y prenómina"

    ' Calcula la asistencia del periodo: faltas (días laborales pasados sin registro),
    ' retardos (posteriores a la hora de entrada más los minutos de tolerancia),
    ' medios días (turno incompleto) y horas extras
    Private Function CalcularAsistencia(cn As NpgsqlConnection, tx As NpgsqlTransaction, empleado As DataRow, inicio As Date, fin As Date) As AsistenciaPeriodoDTO
        Dim a As New AsistenciaPeriodoDTO
        Dim diaDescanso As Integer = ValorEntero(empleado("dia_descanso"), 0)

        ' Sin checadas que respalden el cálculo se asume que asistió todos los
        ' días laborales del periodo. No se calculan retardos, medios días ni
        ' horas extras.
        If Not (ValorBooleano(empleado("checa")) AndAlso ValorEntero(empleado("tipo_empleado_checada_id"), 0) = 2) Then
            ' There is no punch data here, so no first punch is passed and the fallback to the
            ' hire record is disabled.
            a.InicioVigencia = InicioVigenciaEmpleado(empleado, inicio, Nothing, False)
            a.IngresoDentroDelPeriodo = a.InicioVigencia > inicio
            ' Counts only up to today, so future days of the period are not paid as worked.
            a.DiasTrabajados = ContarDiasLaborales(diaDescanso, a.InicioVigencia, fin)
            Return a
        End If

        Dim empleadoId As Integer = CInt(empleado("id"))
        Dim numero As String = empleado("numero_empleado").ToString().Trim()
        ' Fallback order: employee hour, then branch hour, then 7:30.
        Dim horaEntrada As TimeSpan = ObtenerHora(empleado("hora_entrada"), ObtenerHora(empleado("hora_entrada_sucursal"), New TimeSpan(7, 30, 0)))
        ' Negative settings are clamped. The opening tolerance is at least one minute, while the
        ' other two may be zero.
        Dim tolerancia As Integer = Math.Max(0, ValorEntero(empleado("tiempo_retardo"), 10))
        Dim toleranciaApertura As Integer = Math.Max(1, ValorEntero(empleado("apertura_tolerancia_min"), 3))
        Dim entradaValida As Integer = Math.Max(0, ValorEntero(empleado("entrada_valida_min"), 30))
        Dim esAperturador As Boolean = ValorBooleano(empleado("es_encargado_apertura"))

        ' Horas de apertura de la sucursal (chk_aperturas_diarias) del periodo
        Dim aperturas As Dictionary(Of Date, TimeSpan) = CargarAperturas(cn, tx, ValorEntero(empleado("sucursal_id"), 0), inicio, fin)
        ' Días justificados, vacaciones y permisos con goce (con descripción)
        Dim justificadas As Dictionary(Of Date, String) = CargarJustificaciones(cn, tx, empleadoId, inicio, fin)
        ' Días amparados por un permiso SIN goce de sueldo
        Dim diasSinGoce As HashSet(Of Date) = CargarDiasPermiso(cn, tx, empleadoId, inicio, fin, "AND NOT con_goce_sueldo")
        ' Días amparados por un retardo justificado (no generan retardo)
        Dim diasRetardoJust As HashSet(Of Date) = CargarDiasPermiso(cn, tx, empleadoId, inicio, fin, "AND tipo='RETARDO_JUSTIFICADO'")
        ' Días festivos del periodo y cuántos laborales no se trabajaron
        Dim festivos As Dictionary(Of Date, String) = DiasFestivosPos.CargarFestivos(cn, tx, inicio, fin)
        Dim festivosSinLaborar As Integer = 0

        ' Configuración de cálculo de horas extras y turnos incompletos
        Dim calculaHorasExtras As Boolean = ValorBooleano(empleado("calcula_horas_extras"))
        Dim calculaTurnosIncompletos As Boolean = ValorBooleano(empleado("calcula_turnos_incompletos"))

        ' Checadas del periodo: hora mínima (entrada) y máxima (salida) por día
        Dim entradas As New Dictionary(Of Date, TimeSpan)
        Dim salidas As New Dictionary(Of Date, TimeSpan)
        ' Groups punches by calendar day: MIN is the entry and MAX is the exit. Punches are
        ' matched by employee id or by the trimmed punch number, so both feed the same day.
        Using cmd As New NpgsqlCommand("SELECT fecha_hora::date AS fecha, MIN(fecha_hora::time) AS hora, MAX(fecha_hora::time) AS salida FROM chk_checadas WHERE fecha_hora::date BETWEEN @inicio AND @fin AND (empleado_id=@emp OR TRIM(numero_checada::text)=@num) GROUP BY fecha_hora::date", cn, tx)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            cmd.Parameters.AddWithValue("@emp", empleadoId)
            cmd.Parameters.AddWithValue("@num", numero)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim f As Date = dr.GetDateTime(0).Date
                    ' The query returns one row per day, so each date is written once.
                    entradas(f) = dr.GetTimeSpan(1)
                    salidas(f) = dr.GetTimeSpan(2)
                End While
            End Using
        End Using

        ' Primera checada del periodo
        Dim diasSinRegistro As Integer = 0
        Dim primeraChecada As Date? = Nothing
        ' The earliest day with a punch lets the start date fall back to actual attendance.
        For Each k As Date In entradas.Keys
            If Not primeraChecada.HasValue OrElse k < primeraChecada.Value Then
                primeraChecada = k
            End If
        Next
        a.InicioVigencia = InicioVigenciaEmpleado(empleado, inicio, primeraChecada, True)
        a.IngresoDentroDelPeriodo = a.InicioVigencia > inicio

        Dim d As Date = a.InicioVigencia
        While d <= fin
            ' No hay incidencias en el día de descanso de la semana.
            If CInt(d.DayOfWeek) <> diaDescanso Then
                If entradas.ContainsKey(d) Then
                    a.DiasTrabajados += 1
                    If festivos.ContainsKey(d) Then a.FestivosTrabajados += 1
                    ' Hora límite de entrada: hora de entrada más la tolerancia.
                    ' El encargado de apertura no recibe el colchón de la apertura.
                    Dim tolRetardo As TimeSpan = horaEntrada.Add(TimeSpan.FromMinutes(tolerancia))
                    ' The opening hour replaces the normal limit only when the store opens at or
                    ' after that limit. With entry 7:30 and tolerance 10, the limit is 7:40; an
                    ' 8:00 opening moves it to 8:03 with the default opening tolerance of 3.
                    If aperturas.ContainsKey(d) AndAlso Not esAperturador AndAlso aperturas(d) >= tolRetardo Then
                        ' La hora límite es la apertura + apertura_tolerancia_min
                        tolRetardo = aperturas(d).Add(TimeSpan.FromMinutes(toleranciaApertura))
                    End If
                    ' Retardo (salvo retardo justificado)
                    If entradas(d) > tolRetardo AndAlso Not diasRetardoJust.Contains(d) Then
                        a.Retardos += 1
                    End If
                    ' Entrada válida: a más tardar la hora límite más entrada_valida_min
                    Dim limiteEntrada As TimeSpan = tolRetardo.Add(TimeSpan.FromMinutes(entradaValida))
                    Dim quedaATiempo As Boolean = entradas(d) <= limiteEntrada
                    ' With a single punch, the exit equals the entry, which is at or before the
                    ' entry limit. So a day with one punch never yields a duration.
                    Dim tieneSalida As Boolean = salidas.ContainsKey(d) AndAlso salidas(d) > limiteEntrada
                    If quedaATiempo Then
                        If tieneSalida AndAlso salidas(d) > entradas(d) Then
                            Dim duracion As TimeSpan = salidas(d) - entradas(d)
                            ' Turno menor a la jornada fija: medio día
                            If calculaTurnosIncompletos AndAlso duracion < JornadaFija Then
                                a.MediosDias += 1
                            End If
                            ' Turno mayor a la jornada fija: horas extras
                            If calculaHorasExtras AndAlso duracion > JornadaFija Then
                                ' Fractional hours accumulate. A 9h30 shift against an 8h
                                ' JornadaFija adds 1.5.
                                a.HorasExtras += CDec((duracion - JornadaFija).TotalHours)
                                a.DiasConHorasExtras += 1
                            End If
                        End If
                    End If
                ElseIf festivos.ContainsKey(d) AndAlso d <= Date.Today Then
                    ' Día festivo laborable del periodo sin checada: no genera falta.
                    festivosSinLaborar += 1
                ElseIf diasSinGoce.Contains(d) Then
                    ' Unpaid days count as justified but not as worked, so they reach the
                    ' deduction through SinGoceSueldo.
                    a.SinGoceSueldo += 1
                    a.Justificadas += 1
                ElseIf justificadas.ContainsKey(d) Then
                    ' A justified day counts as worked. Labels not starting with "Permiso
                    ' autorizado" or "Vacaciones", such as captured justifications, still count as
                    ' late.
                    a.DiasTrabajados += 1
                    a.Justificadas += 1
                    Dim motivoJust As String = justificadas(d)
                    ' Los permisos autorizados y las vacaciones no generan retardo.
                    If Not motivoJust.StartsWith("Permiso autorizado", StringComparison.OrdinalIgnoreCase) AndAlso Not motivoJust.StartsWith("Vacaciones", StringComparison.OrdinalIgnoreCase) Then
                        a.Retardos += 1
                    End If
                ElseIf d <= Date.Today Then
                    a.Faltas += 1
                    ' Today without a punch counts as an absence and also as a day without a
                    ' record. In "solo días trabajados" mode, the cap below can then remove it.
                    If d = Date.Today Then diasSinRegistro += 1
                Else
                    diasSinRegistro += 1 ' Día futuro del periodo.
                End If
            End If
            d = d.AddDays(1)
        End While

        ' Festivos laborables pagables.
        a.Festivos = DiasFestivosPos.FestivosPagables(
            festivosSinLaborar, ValorBooleano(empleado("solo_dias_trabajados")),
            ValorEntero(empleado("dias_trabajados_periodo"), 6))
        ' Paid holidays are added after the loop, so they count toward the absence cap and toward
        ' prorated pay.
        a.DiasTrabajados += a.Festivos

        ' En modo "solo días trabajados" las faltas no pueden exceder los días
        ' programados del periodo que no se trabajaron ni quedaron sin registro.
        If ValorBooleano(empleado("solo_dias_trabajados")) Then
            Dim diasPeriodo As Integer = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasPeriodo > 0 Then
                ' Example: 6 scheduled days, 3 worked, 1 unpaid and 1 without record leaves room
                ' for at most 1 absence.
                Dim limiteFaltas As Integer = Math.Max(0, diasPeriodo - a.DiasTrabajados - a.SinGoceSueldo - diasSinRegistro)
                a.Faltas = Math.Min(a.Faltas, limiteFaltas)
            End If
        End If

        Return a
    End Function

    ' Días previos al ingreso no deben contarse como faltas.
    Private Function InicioVigenciaEmpleado(empleado As DataRow, inicio As Date, primeraChecada As Date?, permiteRespaldoAlta As Boolean) As Date
        Return NominaPeriodoPos.InicioVigencia(
            inicio,
            ValorFecha(empleado, "fecha_ingreso"),
            ValorFecha(empleado, "fecha_reingreso"),
            ValorFecha(empleado, "fecha_alta"),
            primeraChecada,
            permiteRespaldoAlta)
    End Function

    ' En cálculos prorrateados por días trabajados, no se muestra un "trabajé"
    ' mayor al máximo configurado para el periodo.
    Private Function DiasTrabajadosMostrados(empleado As DataRow, dias As Integer) As Integer
        ' Outside "solo días trabajados" mode, the count is returned uncapped.
        If Not ValorBooleano(empleado("solo_dias_trabajados")) Then Return dias

        Dim diasPeriodo As Integer = ValorEntero(empleado("dias_trabajados_periodo"), 6)
        If diasPeriodo <= 0 Then Return dias

        Return Math.Min(dias, diasPeriodo)
    End Function

    Private Function ValorFecha(fila As DataRow, columna As String) As Date?
        ' A missing column yields no date instead of throwing.
        If Not fila.Table.Columns.Contains(columna) Then Return Nothing
        Dim valor As Object = fila(columna)
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return Nothing

        If TypeOf valor Is Date Then
            Return CDate(valor).Date
        End If

        Dim fecha As Date
        ' Text values are parsed with the current culture.
        If Date.TryParse(valor.ToString(), fecha) Then Return fecha.Date

        Return Nothing
    End Function

    Private Function ContarDiasLaborales(diaDescanso As Integer, inicio As Date, fin As Date) As Integer
        Dim contador As Integer = 0
        ' Days after today are not counted.
        Dim corte As Date = If(fin > Date.Today, Date.Today, fin)
        Dim d As Date = inicio
        While d <= corte
            If CInt(d.DayOfWeek) <> diaDescanso Then contador += 1
            d = d.AddDays(1)
        End While
        Return contador
    End Function

    ' Horas de apertura de la sucursal (chk_aperturas_diarias) para el periodo
    Private Function CargarAperturas(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, inicio As Date, fin As Date) As Dictionary(Of Date, TimeSpan)
        Dim aperturas As New Dictionary(Of Date, TimeSpan)
        Using cmd As New NpgsqlCommand("SELECT fecha, hora_apertura FROM chk_aperturas_diarias WHERE sucursal_id=@s AND fecha BETWEEN @inicio AND @fin AND hora_apertura IS NOT NULL", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' If a branch has several rows for the same date, the last one read wins.
                    aperturas(dr.GetDateTime(0).Date) = dr.GetTimeSpan(1)
                End While
            End Using
        End Using
        Return aperturas
    End Function

    ' Días justificados del periodo con su descripción: justificaciones
    ' capturadas, vacaciones registradas y permisos con goce de sueldo.
    Private Function CargarJustificaciones(cn As NpgsqlConnection, tx As NpgsqlTransaction, empleadoId As Integer, inicio As Date, fin As Date) As Dictionary(Of Date, String)
        Dim justificadas As New Dictionary(Of Date, String)
        Using cmd As New NpgsqlCommand("SELECT fecha, tipo || CASE WHEN COALESCE(observaciones,'')='' THEN '' ELSE ' - ' || observaciones END AS descripcion FROM nom_prenomina_justificaciones WHERE empleado_id=@e AND fecha BETWEEN @inicio AND @fin AND activo", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    justificadas(dr.GetDateTime(0).Date) = If(dr.IsDBNull(1), "", dr.GetString(1))
                End While
            End Using
        End Using

        ' Vacaciones: periodos registrados
        Using cmd As New NpgsqlCommand("SELECT fecha_inicio, fecha_fin, tipo, COALESCE(observaciones,'') FROM nom_vacaciones WHERE empleado_id=@e AND estado='ACTIVO' AND fecha_inicio <= @fin AND fecha_fin >= @inicio", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' Any type other than PAGADAS is labelled as vacation taken.
                    Dim etiq As String = If(dr.GetString(2).Equals("PAGADAS", StringComparison.OrdinalIgnoreCase), "Vacaciones pagadas", "Vacaciones gozadas")
                    Dim obs As String = dr.GetString(3)
                    MarcarRango(justificadas, dr.GetDateTime(0).Date, dr.GetDateTime(1).Date, inicio, fin, etiq & If(obs = "", "", " - " & obs))
                End While
            End Using
        End Using

        ' Permisos autorizados con goce de sueldo (se pagan completos):
        ' se consideran trabajados y no generan descuento ni retardo.
        Using cmd As New NpgsqlCommand("SELECT fecha_inicio, fecha_fin, tipo, COALESCE(observaciones,'') FROM nom_permisos_empleados WHERE empleado_id=@e AND estado='ACTIVO' AND con_goce_sueldo AND tipo <> 'RETARDO_JUSTIFICADO' AND fecha_inicio <= @fin AND fecha_fin >= @inicio", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim obs As String = dr.GetString(3)
                    MarcarRango(justificadas, dr.GetDateTime(0).Date, dr.GetDateTime(1).Date, inicio, fin,
                                "Permiso autorizado - " & EtiquetaTipoPermiso(dr.GetString(2)) & If(obs = "", "", " - " & obs))
                End While
            End Using
        End Using

        Return justificadas
    End Function

    ' Marca con la misma etiqueta cada día de un rango que caiga dentro del
    ' periodo de la prenómina.
    Private Sub MarcarRango(destino As Dictionary(Of Date, String), desde As Date, hasta As Date, limiteInicio As Date, limiteFin As Date, etiqueta As String)
        ' The range is clipped to the period on both ends. A range entirely outside yields no
        ' days.
        Dim d As Date = If(desde < limiteInicio, limiteInicio, desde)
        Dim corte As Date = If(hasta > limiteFin, limiteFin, hasta)
        While d <= corte
            destino(d) = etiqueta
            d = d.AddDays(1)
        End While
    End Sub

    ' Etiqueta legible de un tipo de permiso (columna tipo de nom_permisos_empleados)
    Public Function EtiquetaTipoPermiso(codigo As String) As String
        ' Unknown codes are shown unchanged.
        Select Case codigo
            Case "CUMPLEANOS" : Return "Dia de cumpleanos"
            Case "FALTA_CON_GOCE" : Return "Falta con goce de sueldo"
            Case "FALTA_SIN_GOCE" : Return "Falta sin goce de sueldo"
            Case "INCAPACIDAD_CON_GOCE" : Return "Incapacidad con goce de sueldo"
            Case "INCAPACIDAD_SIN_GOCE" : Return "Incapacidad sin goce de sueldo"
            Case "RETARDO_JUSTIFICADO" : Return "Retardo justificado"
            Case Else : Return codigo
        End Select
    End Function

    ' Conjunto de días (recortados al periodo) amparados por permisos del tipo indicado
    Private Function CargarDiasPermiso(cn As NpgsqlConnection, tx As NpgsqlTransaction, empleadoId As Integer, inicio As Date, fin As Date, filtroExtra As String) As HashSet(Of Date)
        Dim dias As New HashSet(Of Date)
        ' filtroExtra is inserted into the SQL text as is. It must be a full condition starting
        ' with AND.
        Using cmd As New NpgsqlCommand("SELECT fecha_inicio, fecha_fin FROM nom_permisos_empleados WHERE empleado_id=@e AND estado='ACTIVO' " & filtroExtra & " AND fecha_inicio <= @fin AND fecha_fin >= @inicio", cn, tx)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@inicio", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim d As Date = dr.GetDateTime(0).Date
                    If d < inicio Then d = inicio
                    Dim corte As Date = dr.GetDateTime(1).Date
                    If corte > fin Then corte = fin
                    While d <= corte
                        dias.Add(d)
                        d = d.AddDays(1)
                    End While
                End While
            End Using
        End Using
        Return dias
    End Function

    ' Indica si la sucursal abre en domingo (sin configuración o ante un
    ' error se asume que sí abre).
    Private Function SucursalAbreDomingo(sucursalId As Integer) As Boolean
        ' An id of zero or less is treated as opening on Sunday.
        If sucursalId <= 0 Then Return True
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cm As New NpgsqlCommand("SELECT COALESCE(abre_domingo,FALSE) FROM nom_sucursal_config WHERE sucursal_id=@s", cn)
                    cm.Parameters.AddWithValue("@s", sucursalId)
                    Dim res As Object = cm.ExecuteScalar()
                    If res Is Nothing OrElse Convert.IsDBNull(res) Then Return True
                    Return Convert.ToBoolean(res)
                End Using
            End Using
        Catch
            Return True
        End Try
    End Function

    Private Function PeriodoYaConcluido(empleado As DataRow, inicio As Date, fin As Date) As Boolean
        Return NominaPeriodoPos.PeriodoConcluido(
            inicio, fin, ValorBooleano(empleado("abre_domingo")), Date.Today)
    End Function

    ' Si el empleado ingresó durante el periodo de pago, o el periodo aún no
    ' concluye, el sueldo se prorratea por los días trabajados.
    Private Function PagoProrrateado(empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Boolean
        Return asistencia.IngresoDentroDelPeriodo OrElse Not PeriodoYaConcluido(empleado, inicio, fin)
    End Function

    Private Function CalcularSueldoBase(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Decimal
        If tipoPago.Equals("DIARIO", StringComparison.OrdinalIgnoreCase) Then
            ' Daily pay is the daily rate times days worked, including justified days and paid
            ' holidays.
            Return sueldo * asistencia.DiasTrabajados
        End If

        If PagoProrrateado(empleado, asistencia, inicio, fin) Then
            Return CalcularSueldoProrrateado(sueldo, tipoPago, empleado, asistencia, inicio, fin)
        End If

        Return sueldo
    End Function

    Private Function CalcularSueldoProrrateado(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Decimal
        If ValorBooleano(empleado("solo_dias_trabajados")) Then
            Dim diasPeriodo As Integer = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasPeriodo > 0 Then
                ' Example: a salary of 1200 over 6 days with 4 worked pays 800. With 7 worked, the
                ' count is capped at 6 and pays 1200.
                Return sueldo * Math.Min(asistencia.DiasTrabajados, diasPeriodo) / diasPeriodo
            End If
        End If

        Return CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia, inicio, fin) * asistencia.DiasTrabajados
    End Function

    Private Function CalcularDescuentoFaltas(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Decimal
        ' Daily pay is already multiplied by days worked, so absences have nothing left to deduct.
        If tipoPago.Equals("DIARIO", StringComparison.OrdinalIgnoreCase) Then Return 0

        ' El prorrateo normal ya contempla las faltas proporcionalmente.
        If PagoProrrateado(empleado, asistencia, inicio, fin) Then Return 0

        If ValorBooleano(empleado("solo_dias_trabajados")) Then
            Dim diasPeriodo As Integer = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasPeriodo <= 0 Then Return 0
            If asistencia.DiasTrabajados >= diasPeriodo Then Return 0
            ' Example: a salary of 1200 over 6 days with 4 worked gives 200 a day and a deduction
            ' of 400. Since 4/6 is 66.7%, below 75%, one more day is added, for 600. The deduction
            ' never exceeds the salary.
            Dim sueldoDiarioProg As Decimal = sueldo / diasPeriodo
            Dim descuentoProg As Decimal = sueldoDiarioProg * (diasPeriodo - asistencia.DiasTrabajados)
            ' Si cae debajo del mínimo de asistencia se descuenta un día más.
            ' Parametrizable por empleado (0 = desactivado).
            If Not AlcanzaMinimoAsistencia(empleado, asistencia.DiasTrabajados, diasPeriodo) Then
                descuentoProg += sueldoDiarioProg
            End If
            Return Math.Min(descuentoProg, sueldo)
        End If

        ' Example: a daily rate of 200 with 2 absences and 1 unpaid day deducts 600. With 3 worked
        ' out of 6 scheduled (50%), another 200 is added, capped at the salary.
        Dim diasFaltados As Integer = asistencia.Faltas + asistencia.SinGoceSueldo
        Dim sueldoDiario As Decimal = CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia, inicio, fin)
        Dim descuento As Decimal = sueldoDiario * diasFaltados
        ' Periodo programado = trabajados + faltas + sin goce.
        Dim diasProg As Integer = asistencia.DiasTrabajados + asistencia.Faltas + asistencia.SinGoceSueldo
        If Not AlcanzaMinimoAsistencia(empleado, asistencia.DiasTrabajados, diasProg) Then
            descuento += sueldoDiario
        End If
        If descuento <= 0 Then Return 0
        Return Math.Min(descuento, sueldo)
    End Function

    ' ¿El empleado asistió al menos el "dias_minimos_asistidos_pct" del periodo
    ' programado? Por debajo se descuenta un día adicional. 0 en el catálogo
    ' desactiva la regla.
    Private Function AlcanzaMinimoAsistencia(empleado As DataRow, diasTrabajados As Integer, diasProgramados As Integer) As Boolean
        Dim pct As Integer = ValorEntero(empleado("dias_minimos_asistidos_pct"), 75)
        If pct <= 0 Then Return True
        If diasProgramados <= 0 Then Return True
        ' Example: 4 of 6 days gives 66.67, which fails the default 75.
        Return (CDec(diasTrabajados) * 100D / CDec(diasProgramados)) >= pct
    End Function

    Private Function CalcularSueldoDiario(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Decimal
        If tipoPago.Equals("DIARIO", StringComparison.OrdinalIgnoreCase) Then Return sueldo

        If empleado("modo_dias_nomina").ToString().Equals("DIAS_PERIODO", StringComparison.OrdinalIgnoreCase) Then
            ' The count is inclusive: Monday to Sunday gives 7. The guard covers an end date
            ' before the start.
            Dim diasPeriodo As Integer = CInt((fin - inicio).TotalDays) + 1
            If diasPeriodo <= 0 Then diasPeriodo = 7
            Return sueldo / diasPeriodo
        End If

        ' Weekly pay always uses 6 days, whatever the actual days worked.
        If tipoPago.Equals("SEMANAL", StringComparison.OrdinalIgnoreCase) Then Return sueldo / 6D

        ' The divisor is the scheduled days (worked, absences and unpaid). When pay is prorated it
        ' is every working day of the whole period. It falls back to 30 when all are zero.
        Dim diasDivisor As Integer = asistencia.DiasTrabajados + asistencia.Faltas + asistencia.SinGoceSueldo
        If PagoProrrateado(empleado, asistencia, inicio, fin) Then diasDivisor = ContarDiasPeriodoCompleto(ValorEntero(empleado("dia_descanso"), 0), inicio, fin)
        If diasDivisor <= 0 Then diasDivisor = 30
        Return sueldo / diasDivisor
    End Function

    ' Días laborales de todo el periodo, incluidos los días futuros.
    Private Function ContarDiasPeriodoCompleto(diaDescanso As Integer, inicio As Date, fin As Date) As Integer
        Dim contador As Integer = 0
        Dim d As Date = inicio
        While d <= fin
            If CInt(d.DayOfWeek) <> diaDescanso Then contador += 1
            d = d.AddDays(1)
        End While
        Return contador
    End Function

    Private Function CalcularPagoHorasExtras(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodoDTO, inicio As Date, fin As Date) As Decimal
        If asistencia.HorasExtras <= 0 Then Return 0

        Dim sueldoDiario As Decimal = CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia, inicio, fin)
        ' Overtime pays double the hourly rate, taken as the daily rate over 8. Example: 200 a day
        ' gives 25 an hour, so 1.5 hours pays 75.
        Return asistencia.HorasExtras * (sueldoDiario / 8D) * 2D
    End Function

    Private Function CrearVariables(empleado As DataRow, asistencia As AsistenciaPeriodoDTO) As Dictionary(Of String, Object)
        ' Keys are case-insensitive for formula lookups. "asistencias" and "dias_trabajados" carry
        ' the same value. Captured days, captured amount and active loan always start at 0 here.
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"faltas", asistencia.Faltas},
            {"justificadas", asistencia.Justificadas},
            {"retardos", asistencia.Retardos},
            {"asistencias", asistencia.DiasTrabajados},
            {"dias_trabajados", asistencia.DiasTrabajados},
            {"horas_extras", asistencia.HorasExtras},
            {"medios_dias", asistencia.MediosDias},
            {"dias_capturados", 0},
            {"cantidad_capturada", 0},
            {"prestamo_activo", 0},
            {"sucursal", empleado("sucursal").ToString()},
            {"puesto", empleado("puesto").ToString()},
            {"tipo_pago", empleado("tipo_pago").ToString()}
        }
    End Function

#End Region

End Module
