' Seeds and applies the statutory Mexican vacation scheme. It keeps a table of days per year of
' service, one period row per employee and completed year, and a ledger of movements for each
' period. GenerarPeriodos seeds the scheme, reads the table through DiasDeAnio and inserts
' periods. ConsumirDias and AplicarPrescripciones then draw down those balances inside a
' transaction, writing one movement per period touched. Inserts use ON CONFLICT DO NOTHING, so
' seeding and generation can be rerun without duplicates and without overwriting edited values.
' The remaining functions return DataTables for display or write back edited table days.
Option Strict On
Option Explicit On

Imports Npgsql
Imports NpgsqlTypes

Public Module RhVacacionesLeyPos
#Region "Prestaciones de ley - Mexico (LFT 2023)"

    ' Meses despues del fin del periodo en que este prescribe si el
    ' empleado no lo disfruta o liquida.
    Public Const MesesParaPrescribir As Integer = 18

    ' Clave del esquema de prestaciones de ley.
    Public Const EsquemaLeyClave As String = "LEY"

    ''' <summary>Siembra (idempotente) el esquema Ley y su tabla de dias de la
    ''' Ley Federal del Trabajo de 2023, escalonada a 30 dias al 26 anio.</summary>
    Public Sub SembrarEsquemaLey(cn As NpgsqlConnection)
        ' A conflict on clave does nothing, so an existing scheme keeps its current name,
        ' aguinaldo and premium values; this only creates the row the first time.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO rh_prestacion_esquemas (clave, nombre, dias_aguinaldo, " &
            "prima_vacacional_pct, activo) VALUES (@c, 'Prestaciones de ley', 15, 25.00, TRUE) " &
            "ON CONFLICT (clave) DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@c", EsquemaLeyClave)
            cmd.ExecuteNonQuery()
        End Using

        ' The id is read back separately because the insert yields no row when the scheme already
        ' exists; 0 means the row is still missing, and the days table is then left unseeded.
        Dim idEsquema = IdEsquemaLey(cn)
        If idEsquema = 0 Then Exit Sub

        ' Years 1 to 5 are single-year rows (Hasta Nothing); from year 6 each row covers a
        ' five-year range, ending at year 30 with 30 days. Years past 30 have no row, so
        ' DiasDeAnio returns 0 for them.
        Dim filas As New List(Of (Desde As Integer, Hasta As Integer?, Dias As Integer)) From {
            (1, Nothing, 12), (2, Nothing, 14), (3, Nothing, 16), (4, Nothing, 18),
            (5, Nothing, 20), (6, 10, 22), (11, 15, 24), (16, 20, 26),
            (21, 25, 28), (26, 30, 30)
        }
        ' Conflicts on (scheme, start year) are skipped, so days edited through GuardarDiasDeTabla
        ' survive every later call to this method.
        For Each f In filas
            Using cmd As New NpgsqlCommand(
                "INSERT INTO rh_vacacion_tabla (prestacion_esquema_id, anio_servicio, " &
                "anio_servicio_hasta, dias) VALUES (@e, @a, @h, @d) " &
                "ON CONFLICT (prestacion_esquema_id, anio_servicio) DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@e", idEsquema)
                cmd.Parameters.AddWithValue("@a", f.Desde)
                ' A missing Hasta must be sent as DBNull.Value; DiasDeAnio reads a null upper
                ' bound as a row that covers only its own start year.
                cmd.Parameters.AddWithValue("@h", If(f.Hasta.HasValue, CType(f.Hasta.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@d", f.Dias)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Devuelve el id del esquema Ley, o 0 si no existe.</summary>
    Public Function IdEsquemaLey(cn As NpgsqlConnection) As Integer
        Using cmd As New NpgsqlCommand("SELECT id FROM rh_prestacion_esquemas WHERE clave=@c LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", EsquemaLeyClave)
            Dim r = cmd.ExecuteScalar()
            ' ExecuteScalar yields Nothing when no row matches; both that and a null id map to the
            ' 0 sentinel that callers test before going on.
            If r Is Nothing OrElse Convert.IsDBNull(r) Then Return 0
            Return Convert.ToInt32(r)
        End Using
    End Function

    ''' <summary>Dias que corresponden al n-esimo anio de servicio segun la
    ''' tabla del esquema Ley. 0 si no hay renglon que lo cubra.</summary>
    Public Function DiasDeAnio(cn As NpgsqlConnection, idEsquema As Integer, anioServicio As Integer) As Integer
        ' A row matches when it starts at or before the year and is either a single-year row for
        ' exactly that year or a range whose end reaches it; the latest start wins. Year 3 hits
        ' (3, null) for 16 days, year 12 hits (11, 15) for 24, and year 31 matches nothing and
        ' returns 0.
        Using cmd As New NpgsqlCommand(
            "SELECT dias FROM rh_vacacion_tabla " &
            "WHERE prestacion_esquema_id=@e " &
            "  AND anio_servicio <= @a " &
            "  AND ((anio_servicio_hasta IS NULL AND anio_servicio = @a) " &
            "       OR (anio_servicio_hasta IS NOT NULL AND anio_servicio_hasta >= @a)) " &
            "ORDER BY anio_servicio DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEsquema)
            cmd.Parameters.AddWithValue("@a", anioServicio)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse Convert.IsDBNull(r) Then Return 0
            Return Convert.ToInt32(r)
        End Using
    End Function

    ''' <summary>Crea las filas de <c>rh_vacacion_periodos</c> de los empleados
    ''' activos de la sucursal que ya cumplieron anios de servicio a la fecha
    ''' de corte y aun no tienen su periodo. Idempotente: nunca duplica
    ''' (UNIQUE empleado/anio). Devuelve cuantos periodos nuevos se sembraron.</summary>
    Public Function GenerarPeriodos(sucursalId As Integer, corte As Date) As Integer
        Dim creados As Integer = 0
        ' Seeding shares this connection but runs outside any transaction, so the scheme and table
        ' stay committed even if period generation fails later.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarEsquemaLey(cn)
            Dim idEsquema = IdEsquemaLey(cn)
            If idEsquema = 0 Then Return 0

            ' Empleados activos con fecha de ingreso
            Dim empls As New List(Of (Id As Integer, Ingreso As Date))
            ' A sucursalId of 0 disables the branch test. Employees without fecha_ingreso are
            ' excluded, and a null activo counts as active. Sesion.FragmentoFiltroSucursales
            ' appends further SQL to this WHERE.
            Using cmd As New NpgsqlCommand(
                "SELECT id, fecha_ingreso FROM nom_empleados " &
                "WHERE COALESCE(activo, TRUE) AND fecha_ingreso IS NOT NULL " &
                "  AND (@suc = 0 OR sucursal_id = @suc)" &
                Sesion.FragmentoFiltroSucursales("sucursal_id"), cn)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                ' All employees are buffered before any insert, because the reader must be closed
                ' before other commands run on this connection.
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        empls.Add((rd.GetInt32(0), rd.GetDateTime(1)))
                    End While
                End Using
            End Using

            ' Dias de derecho por anio (cache para no consultar la BD por cada empleado)
            Dim diasPorAnio As New Dictionary(Of Integer, Integer)
            ' Sixty lookups up front replace one query per employee and year; any year whose table
            ' days are 0 or missing is skipped below.
            For k = 1 To 60
                diasPorAnio(k) = DiasDeAnio(cn, idEsquema, k)
            Next

            For Each e In empls
                ' El k-esimo aniversario cierra el periodo k: cada periodo
                ' cubre un anio de servicio y aparece al cumplirlo.
                For k = 1 To 60
                    ' Period k runs from the (k-1)th to the kth anniversary. An employee hired
                    ' four years and two months before corte gets periods 1 to 4; the fifth
                    ' anniversary falls after corte and ends the loop. AddYears moves a February
                    ' 29 hire date to February 28 in non-leap years.
                    Dim finP = e.Ingreso.AddYears(k)
                    If finP > corte Then Exit For
                    Dim dias = diasPorAnio(k)
                    If dias <= 0 Then Continue For
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO rh_vacacion_periodos (empleado_id, anio_servicio, " &
                        "fecha_inicio, fecha_fin, fecha_prescripcion, dias_derecho) " &
                        "VALUES (@e, @a, @ini, @fin, @pres, @dias) " &
                        "ON CONFLICT (empleado_id, anio_servicio) DO NOTHING", cn)
                        cmd.Parameters.AddWithValue("@e", e.Id)
                        cmd.Parameters.AddWithValue("@a", k)
                        cmd.Parameters.AddWithValue("@ini", e.Ingreso.AddYears(k - 1))
                        cmd.Parameters.AddWithValue("@fin", finP)
                        cmd.Parameters.AddWithValue("@pres", finP.AddMonths(MesesParaPrescribir))
                        cmd.Parameters.AddWithValue("@dias", CType(dias, Decimal))
                        ' ExecuteNonQuery returns 0 when the period already exists, so creados
                        ' counts only rows inserted by this call.
                        creados += cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Return creados
    End Function

    ''' <summary>Consume dias de vacaciones del empleado en periodos abiertos
    ''' mas antiguos (PEPS). Asi las vacaciones se respetan sin solaparse.
    ''' Crea un movimiento por cada periodo afectado y regresa cuantos dias
    ''' no pudieron asignarse (saldo insuficiente).</summary>
    Public Function ConsumirDias(empleadoId As Integer, dias As Decimal, fecha As Date,
                                 tipo As String, observaciones As String, usuario As String,
                                 Optional vacacionEmpleadoId As Integer = 0) As Decimal
        ' A zero or negative request consumes nothing and reports nothing unassigned.
        If dias <= 0 Then Return 0
        Dim resto As Decimal = dias
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim periodos As New List(Of (Id As Integer, Saldo As Decimal))
                ' Only open periods with a positive balance and a prescription date on or after
                ' fecha qualify, oldest year of service first. The list is buffered so the reader
                ' is closed before the updates run in the same transaction.
                Using cmd As New NpgsqlCommand(
                    "SELECT id, dias_saldo FROM rh_vacacion_periodos " &
                    "WHERE empleado_id=@e AND NOT cerrado AND dias_saldo > 0 " &
                    "AND fecha_prescripcion >= @f ORDER BY anio_servicio", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@f", fecha)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            periodos.Add((rd.GetInt32(0), rd.GetDecimal(1)))
                        End While
                    End Using
                End Using

                For Each p In periodos
                    If resto <= 0 Then Exit For
                    ' Each period gives up to its whole saldo. Asking for 10 days against saldos
                    ' of 4 and 8 takes 4 then 6 and returns 0; against a single saldo of 4 it
                    ' takes 4 and returns 6.
                    Dim aplicar = Math.Min(resto, p.Saldo)
                    ' The column name is interpolated into the SQL, but it can only be one of
                    ' these two literals; any tipo other than "PAGO" counts as enjoyed days.
                    Dim columna = If(tipo = "PAGO", "dias_pagados", "dias_gozados")
                    Using cmd As New NpgsqlCommand(
                        $"UPDATE rh_vacacion_periodos SET {columna} = {columna} + @d " &
                        "WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@d", aplicar)
                        cmd.Parameters.AddWithValue("@id", p.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO rh_vacacion_movimientos (vacacion_periodo_id, " &
                        "vacacion_empleado_id, tipo, dias, fecha, observaciones, usuario) " &
                        "VALUES (@p, @v, @t, @d, @f, @o, @u)", cn, tx)
                        cmd.Parameters.AddWithValue("@p", p.Id)
                        cmd.Parameters.AddWithValue("@v",
                            If(vacacionEmpleadoId > 0, CType(vacacionEmpleadoId, Object), DBNull.Value))
                        ' The ledger tipo is normalized the same way, so it always matches the
                        ' column updated above.
                        cmd.Parameters.AddWithValue("@t", If(tipo = "PAGO", "PAGO", "GOCE"))
                        cmd.Parameters.AddWithValue("@d", aplicar)
                        cmd.Parameters.AddWithValue("@f", fecha)
                        cmd.Parameters.AddWithValue("@o",
                            If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones))
                        cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                    resto -= aplicar
                Next
                ' The commit happens even when resto is still positive, so a partial assignment is
                ' kept and the caller learns the shortfall from the return value.
                tx.Commit()
            End Using
        End Using
        Return resto
    End Function

    ''' <summary>Aplica las prescripciones automaticas: todo periodo abierto
    ''' con fecha_prescripcion ya pasada se cierra completo y queda prescrito.
    ''' Registra un movimiento PRESCRIPCION por cada periodo. Idempotente.</summary>
    Public Function AplicarPrescripciones(corte As Date, usuario As String) As Integer
        Dim prescritos As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim lista As New List(Of (Id As Integer, Saldo As Decimal))
                ' The strict less-than pairs with the greater-or-equal in ConsumirDias: on its
                ' prescription date a period can still be consumed, and from the next day on it is
                ' prescribed. Closed periods and those with no saldo are not selected, which makes
                ' reruns harmless; a period whose saldo is already zero is never closed here.
                Using cmd As New NpgsqlCommand(
                    "SELECT id, dias_saldo FROM rh_vacacion_periodos " &
                    "WHERE NOT cerrado AND fecha_prescripcion < @f AND dias_saldo > 0", cn, tx)
                    cmd.Parameters.AddWithValue("@f", corte)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            lista.Add((rd.GetInt32(0), rd.GetDecimal(1)))
                        End While
                    End Using
                End Using
                For Each p In lista
                    ' The whole remaining balance is logged as one PRESCRIPCION movement, with no
                    ' vacacion_empleado_id.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO rh_vacacion_movimientos (vacacion_periodo_id, " &
                        "tipo, dias, fecha, observaciones, usuario) " &
                        "VALUES (@p, 'PRESCRIPCION', @d, @f, @o, @u)", cn, tx)
                        cmd.Parameters.AddWithValue("@p", p.Id)
                        cmd.Parameters.AddWithValue("@d", p.Saldo)
                        cmd.Parameters.AddWithValue("@f", corte)
                        cmd.Parameters.AddWithValue("@o",
                            "Prescripcion automatica a los " & MesesParaPrescribir & " meses")
                        cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The prescribed days are added to dias_gozados and the period is closed, so
                    ' afterwards it drops out of ConsumirDias and out of this query.
                    Using cmd As New NpgsqlCommand(
                        "UPDATE rh_vacacion_periodos SET dias_gozados = dias_gozados + @d, " &
                        "cerrado=TRUE WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@d", p.Saldo)
                        cmd.Parameters.AddWithValue("@id", p.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                    prescritos += 1
                Next
                tx.Commit()
            End Using
        End Using
        Return prescritos
    End Function

    ''' <summary>Periodos de vacaciones (saldos Ley), bajo el filtro de
    ''' sucursales y con posibilidad de empleado especifico.</summary>
    Public Function ObtenerPeriodos(empleadoId As Integer, sucursalId As Integer,
                                    soloConSaldo As Boolean,
                                    Optional incluirBajas As Boolean = False) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The situacion CASE is evaluated top down, so a closed period reads Cerrado even when
            ' past its prescription date. Por prescribir means within 60 days of CURRENT_DATE on
            ' the database server, not of any corte used elsewhere. An empleadoId or sucursalId of
            ' 0 removes that filter, soloConSaldo False keeps zero-balance periods, and
            ' incluirBajas False hides inactive employees.
            Using da As New NpgsqlDataAdapter(
                "
SELECT p.id, p.empleado_id,
       TRIM(e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       e.numero_empleado,
       p.anio_servicio,
       TO_CHAR(p.fecha_inicio,'DD/MM/YYYY') AS inicio,
       TO_CHAR(p.fecha_fin,'DD/MM/YYYY') AS fin,
       TO_CHAR(p.fecha_prescripcion,'DD/MM/YYYY') AS prescribe,
       p.dias_derecho, p.dias_gozados, p.dias_pagados, p.dias_saldo,
       CASE WHEN p.cerrado THEN 'Cerrado'
            WHEN p.dias_saldo <= 0 THEN 'Sin saldo'
            WHEN p.fecha_prescripcion < CURRENT_DATE THEN 'PRESCRITO'
            WHEN p.fecha_prescripcion <= CURRENT_DATE + 60 THEN 'Por prescribir'
            ELSE 'Vigente' END AS situacion
FROM rh_vacacion_periodos p
INNER JOIN nom_empleados e ON e.id = p.empleado_id
WHERE (@emp = 0 OR p.empleado_id = @emp)
  AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
  AND (NOT @conSaldo OR p.dias_saldo > 0)
  AND (@bajas OR COALESCE(e.activo, TRUE))
ORDER BY e.nombre, p.anio_servicio", cn)
                da.SelectCommand.Parameters.AddWithValue("@emp", empleadoId)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.SelectCommand.Parameters.AddWithValue("@conSaldo", soloConSaldo)
                da.SelectCommand.Parameters.AddWithValue("@bajas", incluirBajas)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Movimientos captados de un periodo de vacaciones Ley.</summary>
    Public Function ObtenerMovimientos(periodoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Movements come in date order, with id breaking ties, and null observations or users
            ' arrive as empty strings.
            Using da As New NpgsqlDataAdapter(
                "
SELECT m.id, m.tipo, m.dias,
       TO_CHAR(m.fecha,'DD/MM/YYYY') AS fecha,
       COALESCE(m.observaciones,'') AS observaciones,
       COALESCE(m.usuario,'') AS usuario,
       TO_CHAR(m.created_at,'DD/MM/YYYY HH24:MI') AS capturado
FROM rh_vacacion_movimientos m
WHERE m.vacacion_periodo_id = @p
ORDER BY m.fecha, m.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@p", periodoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Tabla editable de dias del esquema Ley.</summary>
    Public Function ObtenerTablaDias() As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Seeding first means the grid is never empty on first open, while rows already edited
            ' are left alone; the id column is what GuardarDiasDeTabla expects.
            SembrarEsquemaLey(cn)
            Using da As New NpgsqlDataAdapter(
                "
SELECT t.id, t.anio_servicio, t.anio_servicio_hasta, t.dias
FROM rh_vacacion_tabla t
INNER JOIN rh_prestacion_esquemas e ON e.id = t.prestacion_esquema_id
WHERE e.clave = @c
ORDER BY t.anio_servicio", cn)
                da.SelectCommand.Parameters.AddWithValue("@c", EsquemaLeyClave)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Guarda los dias de un renglon desde la pantalla de captura.</summary>
    Public Sub GuardarDiasDeTabla(tablaId As Integer, dias As Integer)
        ' Zero is allowed and makes GenerarPeriodos skip that year; an unknown tablaId updates no
        ' row and raises no error.
        If dias < 0 Then Throw New InvalidOperationException("Los dias no pueden ser negativos.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE rh_vacacion_tabla SET dias=@d WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@d", dias)
                cmd.Parameters.AddWithValue("@id", tablaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region
End Module
