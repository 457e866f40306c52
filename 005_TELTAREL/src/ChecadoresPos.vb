' Works against the time-clock tables: the clock catalog, punches in chk_checadas, each clock's
' roster in chk_empleados_reloj, the download log, opening staff, daily openings and ADMS devices.
' Punches come from reader batches (GuardarLecturas) or from chk_checadas_adms
' (IntegrarChecadasAdms). Each punch is matched to a payroll employee through the active roster
' row with the same clock and number. Unmatched punches keep empleado_id NULL until Homologar or
' HomologarAutomatico links the roster row and DevolverChecadas hands them over. Every insert path
' first checks clock, number and timestamp, so repeated reads do not duplicate punches.
Imports Npgsql

''' <summary>
''' Checadores de huella: catalogo de relojes, marcas leidas (por el ayudante o por ADMS),
''' padron de cada reloj y su homologacion con los empleados de nomina, checadas a mano,
''' encargados de apertura y aperturas diarias.
''' </summary>
Public Module ChecadoresPos

    ''' <summary>
    ''' Fallback cutoff that FechaCorteReloj returns when a clock has no stored punches, so
    ''' everything on the device gets read. It is parsed with the invariant culture, so the
    ''' machine's locale does not change it.
    ''' </summary>
    Private Const FechaSinCorte As String = "2000-01-01"

    '----------------------------------------------------------------
    ' RELOJES
    '----------------------------------------------------------------

    Public Function ObtenerRelojes(incluirInactivos As Boolean) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT r.id, r.nombre, COALESCE(r.ip,'') AS ip, r.puerto, COALESCE(r.serial,'') AS serial, " &
                "COALESCE(r.machine_number,1) AS machine_number, r.sucursal_id, COALESCE(s.nombre,'') AS sucursal, " &
                "COALESCE(r.tipo_checador,'RED') AS tipo_checador, COALESCE(r.usa_adms,FALSE) AS usa_adms, " &
                "r.ultima_descarga, r.activo " &
                "FROM chk_relojes r LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id " &
                "WHERE (@todos OR r.activo) ORDER BY r.nombre", cn)
                cmd.Parameters.AddWithValue("@todos", incluirInactivos)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Da de alta (Id = 0) o actualiza un reloj; devuelve su id.</summary>
    Public Function GuardarReloj(dto As RelojDTO) As Integer
        If dto Is Nothing OrElse String.IsNullOrWhiteSpace(dto.Nombre) Then
            Throw New InvalidOperationException("Escribe el nombre del checador.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An Id above 0 selects UPDATE, otherwise INSERT. Both end in RETURNING id, so
            ' ExecuteScalar yields the id. An UPDATE of an id that is not in the table returns no
            ' row, which comes back as Nothing.
            Dim sql = If(dto.Id > 0,
                "UPDATE chk_relojes SET nombre=@n, ip=@ip, puerto=@p, serial=@s, sucursal_id=@suc, machine_number=@m, " &
                "activo=@a, usa_adms=@adms, tipo_checador=@t WHERE id=@id RETURNING id",
                "INSERT INTO chk_relojes (nombre, ip, puerto, serial, sucursal_id, machine_number, activo, usa_adms, tipo_checador) " &
                "VALUES (@n, @ip, @p, @s, @suc, @m, @a, @adms, @t) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@n", dto.Nombre.Trim())
                cmd.Parameters.AddWithValue("@ip", If(dto.Ip, "").Trim())
                ' A port of 0 or less falls back to BuscarRelojesRedPos.PuertoZk, and a machine
                ' number of 0 or less falls back to 1.
                cmd.Parameters.AddWithValue("@p", If(dto.Puerto > 0, dto.Puerto, BuscarRelojesRedPos.PuertoZk))
                cmd.Parameters.AddWithValue("@s", If(dto.Serial, "").Trim())
                cmd.Parameters.AddWithValue("@suc", If(dto.SucursalId.HasValue, CObj(dto.SucursalId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@m", If(dto.MachineNumber > 0, dto.MachineNumber, 1))
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                cmd.Parameters.AddWithValue("@adms", dto.UsaAdms)
                ' A blank type is stored as RED. The type is upper-cased, so "movil" is saved as
                ' MOVIL, which ObtenerRelojesParaLectura then excludes.
                cmd.Parameters.AddWithValue("@t", If(String.IsNullOrWhiteSpace(dto.TipoChecador), "RED", dto.TipoChecador.Trim().ToUpperInvariant()))
                ' @id is bound on both paths; only the UPDATE text uses it.
                cmd.Parameters.AddWithValue("@id", dto.Id)
                Dim id = cmd.ExecuteScalar()
                ' Only the UPDATE path can reach this, when the id matched no row.
                If id Is Nothing Then Throw New InvalidOperationException("Ese checador no existe.")
                Return Convert.ToInt32(id)
            End Using
        End Using
    End Function

    ''' <summary>Un reloj con marcas o padron solo se desactiva, para no dejar checadas sin su reloj;
    ''' uno sin nada se borra.</summary>
    Public Function EliminarOdesactivarReloj(id As Integer) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Escalar returns Nothing when no clock has that id.
            Dim nombre = Escalar(cn, "SELECT nombre FROM chk_relojes WHERE id=@id", id)
            If nombre Is Nothing Then Throw New InvalidOperationException("Ese checador no existe.")
            ' The SELECT 1 WHERE EXISTS query returns a row only if the clock has punches or
            ' roster rows. IsNot Nothing turns that into a Boolean.
            Dim usado = Escalar(cn, "SELECT 1 WHERE EXISTS (SELECT 1 FROM chk_checadas WHERE reloj_id=@id) " &
                                    "OR EXISTS (SELECT 1 FROM chk_empleados_reloj WHERE reloj_origen_id=@id)", id) IsNot Nothing
            ' A clock that is in use is only deactivated, so its punches and roster keep their
            ' clock; an unused clock is deleted.
            Using cmd As New NpgsqlCommand(If(usado, "UPDATE chk_relojes SET activo=FALSE WHERE id=@id", "DELETE FROM chk_relojes WHERE id=@id"), cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
            ' The log entry and the returned message both reflect which of the two actions
            ' happened.
            RegistrarBitacora(If(usado, "DESACTIVAR", "ELIMINAR"), "chk_relojes", id, Convert.ToString(nombre))
            Return If(usado, "El checador " & Convert.ToString(nombre) & " tiene checadas o padron: quedo desactivado.",
                             "El checador " & Convert.ToString(nombre) & " se elimino.")
        End Using
    End Function

    ''' <summary>Relojes activos que se leen: todos menos los moviles.</summary>
    Public Function ObtenerRelojesParaLectura() As List(Of RelojDTO)
        Dim lista As New List(Of RelojDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active clocks that are not MOVIL are returned. A stored port of 0 or null
            ' becomes PuertoZk when the DTO is filled, and a null branch becomes Nothing.
            Using cmd As New NpgsqlCommand(
                "SELECT id, nombre, COALESCE(ip,''), COALESCE(puerto,0), COALESCE(serial,''), sucursal_id, " &
                "COALESCE(machine_number,1), COALESCE(usa_adms,FALSE), COALESCE(tipo_checador,'RED') " &
                "FROM chk_relojes WHERE activo AND COALESCE(tipo_checador,'RED') <> 'MOVIL' ORDER BY nombre", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New RelojDTO With {
                            .Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .Ip = rd.GetString(2),
                            .Puerto = If(rd.GetInt32(3) > 0, rd.GetInt32(3), BuscarRelojesRedPos.PuertoZk),
                            .Serial = rd.GetString(4),
                            .SucursalId = If(rd.IsDBNull(5), CType(Nothing, Integer?), rd.GetInt32(5)),
                            .MachineNumber = rd.GetInt32(6), .UsaAdms = rd.GetBoolean(7), .TipoChecador = rd.GetString(8)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Desde cuando se leen las marcas de un reloj: el dia de su ultima marca guardada
    ''' (ese dia se relee; las repetidas no entran). Sin marcas, todo lo que tenga.</summary>
    Public Function FechaCorteReloj(relojId As Integer) As DateTime
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim ultima = Escalar(cn, "SELECT MAX(fecha_hora) FROM chk_checadas WHERE reloj_id=@id", relojId)
            ' MAX over no rows yields a single DBNull rather than no row, so both checks are
            ' needed. DBNull means the clock has no punches yet.
            If ultima Is Nothing OrElse ultima Is DBNull.Value Then Return Date.Parse(FechaSinCorte, CultureInfo.InvariantCulture)
            ' Only the date is kept: a last punch at 18:05 gives midnight of that day. The whole
            ' day is read again, and GuardarLecturas counts those already stored as DUPLICADO.
            Return Convert.ToDateTime(ultima).Date
        End Using
    End Function

    '----------------------------------------------------------------
    ' MARCAS LEIDAS Y PADRON
    '----------------------------------------------------------------

    ''' <summary>
    ''' Guarda las marcas leidas de los relojes. Una marca que ya esta (mismo reloj, numero y
    ''' hora) cuenta como repetida; la que no trae numero valido o su reloj no existe, como error.
    ''' Cada reloj se guarda en su transaccion y deja su renglon en la bitacora de descargas.
    ''' </summary>
    Public Function GuardarLecturas(lecturas As List(Of LecturaRelojDTO)) As ResumenIngestaDTO
        Dim res As New ResumenIngestaDTO
        ' A Nothing or empty batch returns a zeroed summary without opening a connection.
        If lecturas Is Nothing OrElse lecturas.Count = 0 Then Return res
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Readings are grouped by clock, and each group gets its own transaction and log row.
            ' If one clock's group throws, the groups committed before it stay saved.
            For Each grupo In lecturas.GroupBy(Function(l) l.RelojId)
                Dim nuevas = 0, repetidas = 0, errores = 0
                ' Nothing means the clock id is unknown. Every reading in that group then becomes
                ' ERROR, and no download-log row is written for it.
                Dim nombreReloj = Escalar(cn, "SELECT nombre FROM chk_relojes WHERE id=@id", grupo.Key)
                ' El nombre de cada numero en el padron del reloj (lo deja SincronizarPadronReloj).
                Dim padron As New Dictionary(Of Integer, String)
                ' The roster names are read into memory before the transaction starts. Only rows
                ' with a number and a non-empty name are loaded, and they only fill
                ' EmpleadoChecador in the detail.
                Using cmd As New NpgsqlCommand("SELECT numero_checada, nombre FROM chk_empleados_reloj WHERE reloj_origen_id=@id AND numero_checada IS NOT NULL AND COALESCE(nombre,'') <> ''", cn)
                    cmd.Parameters.AddWithValue("@id", grupo.Key)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : padron(rd.GetInt32(0)) = rd.GetString(1) : End While
                    End Using
                End Using
                Using tx = cn.BeginTransaction()
                    For Each l In grupo
                        Dim det As New ResultadoLecturaDTO With {.NumeroChecada = l.NumeroChecada, .FechaHora = l.FechaHora,
                                                                 .TipoMarca = l.TipoMarca, .Reloj = Convert.ToString(nombreReloj)}
                        Dim numero As Integer
                        If nombreReloj Is Nothing Then
                            det.Resultado = "ERROR" : det.Mensaje = "El reloj " & grupo.Key & " no existe."
                        ElseIf Not Integer.TryParse(If(l.NumeroChecada, "").Trim(), numero) Then
                            det.Resultado = "ERROR" : det.Mensaje = "Numero de checada no valido."
                        Else
                            If padron.ContainsKey(numero) Then det.EmpleadoChecador = padron(numero)
                            ' INSERT ... SELECT from the clock row inserts only if the clock
                            ' exists and no punch has the same clock, number and time. The
                            ' employee comes from the active roster row and stays null if
                            ' unlinked. es_excepcion is true when the employee's branch differs
                            ' from the clock's, and false when either is unknown. LIMIT 1 keeps
                            ' several matching roster rows from inserting several punches.
                            Using cmd As New NpgsqlCommand(
                                "INSERT INTO chk_checadas (reloj_id, numero_checada, empleado_id, fecha_hora, tipo_marca, verify_mode, work_code, " &
                                "origen_registro, sucursal_reloj_id, es_excepcion, fecha_descarga) " &
                                "SELECT r.id, @n, er.empleado_id, @f, @t, @v, @w, 'RELOJ', r.sucursal_id, " &
                                "COALESCE(e.sucursal_id <> r.sucursal_id, FALSE), LOCALTIMESTAMP " &
                                "FROM chk_relojes r " &
                                "LEFT JOIN chk_empleados_reloj er ON er.reloj_origen_id = r.id AND er.numero_checada::text = @n::text AND er.activo " &
                                "LEFT JOIN nom_empleados e ON e.id = er.empleado_id " &
                                "WHERE r.id = @r AND NOT EXISTS (SELECT 1 FROM chk_checadas c WHERE c.reloj_id = @r " &
                                "AND c.numero_checada::text = @n::text AND c.fecha_hora = @f) " &
                                "LIMIT 1 RETURNING (SELECT TRIM(COALESCE(x.nombre,'') || ' ' || COALESCE(x.apellido,'')) FROM nom_empleados x WHERE x.id = chk_checadas.empleado_id)", cn, tx)
                                cmd.Parameters.AddWithValue("@r", grupo.Key)
                                cmd.Parameters.AddWithValue("@n", numero)
                                cmd.Parameters.AddWithValue("@f", l.FechaHora)
                                cmd.Parameters.AddWithValue("@t", l.TipoMarca)
                                cmd.Parameters.AddWithValue("@v", l.VerifyMode)
                                cmd.Parameters.AddWithValue("@w", l.WorkCode)
                                ' A returned row means the punch was inserted, and it carries the
                                ' linked employee's full name. No row means the NOT EXISTS check
                                ' found the same punch already stored.
                                Using rd = cmd.ExecuteReader()
                                    If rd.Read() Then
                                        det.Resultado = "INSERTADO"
                                        If Not rd.IsDBNull(0) AndAlso rd.GetString(0) <> "" Then det.EmpleadoHomologado = rd.GetString(0)
                                    Else
                                        det.Resultado = "DUPLICADO"
                                    End If
                                End Using
                            End Using
                        End If
                        ' Every reading falls into exactly one of three counters, and any result
                        ' other than inserted or duplicate counts as an error.
                        Select Case det.Resultado
                            Case "INSERTADO" : nuevas += 1
                            Case "DUPLICADO" : repetidas += 1
                            Case Else : errores += 1
                        End Select
                        res.Detalle.Add(det)
                    Next
                    ' An unknown clock gets neither a last-download stamp nor a log row.
                    If nombreReloj IsNot Nothing Then
                        Using cmd As New NpgsqlCommand(
                            "UPDATE chk_relojes SET ultima_descarga = LOCALTIMESTAMP WHERE id=@r; " &
                            "INSERT INTO chk_descargas_bitacora (reloj_id, fecha, fecha_inicio, fecha_fin, registros_leidos, registros_nuevos, resultado, mensaje, usuario) " &
                            "VALUES (@r, LOCALTIMESTAMP, @i, @f, @l, @n, @res, @m, @u)", cn, tx)
                            cmd.Parameters.AddWithValue("@r", grupo.Key)
                            ' The logged range comes from the minimum and maximum times of the
                            ' whole group, including readings that failed.
                            cmd.Parameters.AddWithValue("@i", grupo.Min(Function(x) x.FechaHora))
                            cmd.Parameters.AddWithValue("@f", grupo.Max(Function(x) x.FechaHora))
                            cmd.Parameters.AddWithValue("@l", grupo.Count())
                            cmd.Parameters.AddWithValue("@n", nuevas)
                            ' The result is OK only when there were no errors; duplicates alone do
                            ' not make it CON ERRORES.
                            cmd.Parameters.AddWithValue("@res", If(errores = 0, "OK", "CON ERRORES"))
                            cmd.Parameters.AddWithValue("@m", $"Nuevas: {nuevas}, repetidas: {repetidas}, con error: {errores}.")
                            cmd.Parameters.AddWithValue("@u", If(Sesion.LoginActual, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' Committing here makes this clock's punches and its log row permanent
                    ' together.
                    tx.Commit()
                End Using
                ' Group counts are added to the totals only after the commit, so they cover saved
                ' groups only.
                res.Insertados += nuevas : res.Duplicados += repetidas : res.Errores += errores
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Deja el padron del reloj como lo trae el aparato: da de alta los numeros nuevos y
    ''' actualiza el nombre de los que cambiaron. Devuelve cuantos renglones se tocaron.
    ''' Los numeros que el reloj ya no trae se quedan: sus marcas siguen siendo de ellos.
    ''' </summary>
    Public Function SincronizarPadronReloj(relojId As Integer, empleados As List(Of EmpleadoRelojDTO)) As Integer
        ' An empty list returns 0 without checking that the clock exists.
        If empleados Is Nothing OrElse empleados.Count = 0 Then Return 0
        Dim tocados = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Escalar gives Nothing when no clock has that id. It gives DBNull when the clock
            ' exists but has no branch, and that case passes on to @s, so new roster rows get a
            ' null branch.
            Dim sucursal = Escalar(cn, "SELECT sucursal_id FROM chk_relojes WHERE id=@id", relojId)
            If sucursal Is Nothing Then Throw New InvalidOperationException("Ese checador no existe.")
            Using tx = cn.BeginTransaction()
                For Each e In empleados
                    ' The update touches a row only when the name changed or the row was inactive,
                    ' so an unchanged entry adds 0 to the count. The number is compared as text,
                    ' so integer and text values line up.
                    Using cmd As New NpgsqlCommand(
                        "UPDATE chk_empleados_reloj SET nombre=@nom, activo=TRUE WHERE reloj_origen_id=@r AND numero_checada::text=@n::text " &
                        "AND (nombre IS DISTINCT FROM @nom OR NOT activo)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", relojId)
                        cmd.Parameters.AddWithValue("@n", e.NumeroChecada)
                        cmd.Parameters.AddWithValue("@nom", If(e.Nombre, "").Trim())
                        tocados += cmd.ExecuteNonQuery()
                    End Using
                    ' Runs after the update and inserts only if no row exists for that number, so
                    ' each entry adds 0 or 1. For example, one unchanged, one renamed and one new
                    ' number return 2.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO chk_empleados_reloj (reloj_origen_id, numero_checada, nombre, sucursal_id, activo) " &
                        "SELECT @r, @n, @nom, @s, TRUE WHERE NOT EXISTS (SELECT 1 FROM chk_empleados_reloj " &
                        "WHERE reloj_origen_id=@r AND numero_checada::text=@n::text)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", relojId)
                        cmd.Parameters.AddWithValue("@n", e.NumeroChecada)
                        cmd.Parameters.AddWithValue("@nom", If(e.Nombre, "").Trim())
                        cmd.Parameters.AddWithValue("@s", sucursal)
                        tocados += cmd.ExecuteNonQuery()
                    End Using
                Next
                ' All updates and inserts commit together, so a failure on any entry leaves the
                ' roster as it was.
                tx.Commit()
            End Using
        End Using
        Return tocados
    End Function

    '----------------------------------------------------------------
    ' CHECADAS
    '----------------------------------------------------------------

    ''' <summary>Checada capturada a mano: pide motivo y queda en la bitacora.</summary>
    Public Function RegistrarChecadaManual(empleadoId As Integer, fechaHora As DateTime, tipoMarca As Integer, motivo As String) As Long
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Escribe el motivo de la checada a mano.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO chk_checadas (empleado_id, fecha_hora, tipo_marca, origen_registro, sucursal_reloj_id, es_excepcion, fecha_descarga, motivo, usuario) " &
                "SELECT e.id, @f, @t, 'MANUAL', e.sucursal_id, FALSE, LOCALTIMESTAMP, @m, @u FROM nom_empleados e WHERE e.id=@e RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@f", fechaHora)
                cmd.Parameters.AddWithValue("@t", tipoMarca)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@u", If(Sesion.LoginActual, ""))
                Dim id = cmd.ExecuteScalar()
                If id Is Nothing Then Throw New InvalidOperationException("Ese empleado no existe.")
                ' The log entry is written outside any transaction once the insert has returned
                ' its id.
                RegistrarBitacora("CHECADA_MANUAL", "chk_checadas", id, "Empleado " & empleadoId & " " & fechaHora.ToString("yyyy-MM-dd HH:mm:ss") & ". Motivo: " & motivo.Trim())
                Return Convert.ToInt64(id)
            End Using
        End Using
    End Function

    ''' <summary>Borra una checada; pide motivo y deja en la bitacora de quien era y cuando.</summary>
    Public Sub EliminarChecada(id As Long, motivo As String)
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Escribe el motivo para borrar la checada.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "DELETE FROM chk_checadas WHERE id=@id RETURNING COALESCE(empleado_id::text, '#' || COALESCE(numero_checada::text,'')) || ' ' || to_char(fecha_hora,'YYYY-MM-DD HH24:MI:SS')", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim que = cmd.ExecuteScalar()
                If que Is Nothing Then Throw New InvalidOperationException("Esa checada ya no existe.")
                RegistrarBitacora("ELIMINAR_CHECADA", "chk_checadas", id, Convert.ToString(que) & ". Motivo: " & motivo.Trim())
            End Using
        End Using
    End Sub

    ''' <summary>Checadas del rango; empleadoId y sucursalId en 0 no filtran. soloSinResolver trae
    ''' las que aun no tienen empleado.</summary>
    Public Function ObtenerChecadas(desde As Date, hasta As Date, empleadoId As Integer, sucursalId As Integer, soloSinResolver As Boolean) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Optional filters are added to the SQL text, and their parameters are bound only when
            ' used. Sesion.FragmentoFiltroSucursales appends the session's own branch restriction
            ' on sucursal_reloj_id.
            Using cmd As New NpgsqlCommand(
                "SELECT c.id, c.fecha_hora, c.numero_checada, c.empleado_id, " &
                "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, COALESCE(e.numero_empleado::text,'') AS numero_empleado, " &
                "c.reloj_id, COALESCE(r.nombre,'') AS reloj, c.sucursal_reloj_id, COALESCE(s.nombre,'') AS sucursal, " &
                "COALESCE(c.tipo_marca,0) AS tipo_marca, COALESCE(c.es_excepcion,FALSE) AS es_excepcion, " &
                "COALESCE(c.origen_registro,'RELOJ') AS origen_registro, c.fecha_descarga " &
                "FROM chk_checadas c LEFT JOIN nom_empleados e ON e.id = c.empleado_id " &
                "LEFT JOIN chk_relojes r ON r.id = c.reloj_id LEFT JOIN sis_sucursales s ON s.id = c.sucursal_reloj_id " &
                "WHERE c.fecha_hora >= @d AND c.fecha_hora < @h " &
                If(empleadoId > 0, "AND c.empleado_id=@e ", "") &
                If(sucursalId > 0, "AND c.sucursal_reloj_id=@s ", "") &
                If(soloSinResolver, "AND c.empleado_id IS NULL ", "") &
                Sesion.FragmentoFiltroSucursales("c.sucursal_reloj_id") &
                " ORDER BY c.fecha_hora", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' The range is half-open, ending at midnight after hasta, so the whole last day is
                ' included. With desde equal to hasta, it covers exactly that one day.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                If empleadoId > 0 Then cmd.Parameters.AddWithValue("@e", empleadoId)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    Public Function ObtenerBitacoraDescargas(desde As Date, hasta As Date) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The same half-open day range is applied to the log date, newest first.
            Using cmd As New NpgsqlCommand(
                "SELECT b.id, b.fecha, COALESCE(r.nombre,'') AS reloj, b.fecha_inicio, b.fecha_fin, b.registros_leidos, " &
                "b.registros_nuevos, b.resultado, b.mensaje, b.usuario FROM chk_descargas_bitacora b " &
                "LEFT JOIN chk_relojes r ON r.id = b.reloj_id WHERE b.fecha >= @d AND b.fecha < @h ORDER BY b.fecha DESC", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    '----------------------------------------------------------------
    ' HOMOLOGACION: numero del reloj -> empleado de nomina
    '----------------------------------------------------------------

    Public Function ObtenerEmpleadosReloj(relojId As Integer, soloSinHomologar As Boolean) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A relojId of 0 lists every clock. soloSinHomologar keeps only active rows with no
            ' employee.
            Using cmd As New NpgsqlCommand(
                "SELECT er.id, er.numero_checada, er.nombre AS nombre_en_reloj, er.reloj_origen_id, COALESCE(r.nombre,'') AS reloj, " &
                "COALESCE(s.nombre,'') AS sucursal, er.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, er.activo " &
                "FROM chk_empleados_reloj er LEFT JOIN chk_relojes r ON r.id = er.reloj_origen_id " &
                "LEFT JOIN sis_sucursales s ON s.id = er.sucursal_id LEFT JOIN nom_empleados e ON e.id = er.empleado_id " &
                "WHERE (@r = 0 OR er.reloj_origen_id = @r) " & If(soloSinHomologar, "AND er.empleado_id IS NULL AND er.activo ", "") &
                "ORDER BY r.nombre, er.numero_checada", cn)
                cmd.Parameters.AddWithValue("@r", relojId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Liga un numero del reloj a su empleado y le devuelve las checadas que tenia sin
    ''' dueno en ese reloj. Devuelve cuantas checadas le tocaron.</summary>
    Public Function Homologar(empleadoRelojId As Integer, empleadoId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The employee check, the link and the punch handover share one transaction, so an
            ' unknown roster id rolls everything back.
            Using tx = cn.BeginTransaction()
                If Escalar(cn, "SELECT 1 FROM nom_empleados WHERE id=@id", empleadoId, tx) Is Nothing Then
                    Throw New InvalidOperationException("Ese empleado no existe.")
                End If
                ' Any previous link is overwritten. Punches that already have an employee keep it,
                ' because DevolverChecadas moves only punches whose employee is null.
                Using cmd As New NpgsqlCommand("UPDATE chk_empleados_reloj SET empleado_id=@e WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@id", empleadoRelojId)
                    If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ese numero de reloj no existe.")
                End Using
                Dim devueltas = DevolverChecadas(cn, tx, "er.id = @id", empleadoRelojId)
                tx.Commit()
                ' The log entry is written only after the commit.
                RegistrarBitacora("HOMOLOGAR", "chk_empleados_reloj", empleadoRelojId, "Empleado " & empleadoId & ", checadas devueltas: " & devueltas)
                Return devueltas
            End Using
        End Using
    End Function

    ''' <summary>Quita la liga; las checadas de ese numero en ese reloj vuelven a quedar sin dueno.</summary>
    Public Sub DeshacerHomologacion(empleadoRelojId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Punches are cleared first by matching the roster row's current employee, then
                ' the link is removed. In the reverse order, the punch update would match nothing.
                ' Manual punches keep their employee, and an unknown id changes nothing without
                ' raising an error.
                Using cmd As New NpgsqlCommand(
                    "UPDATE chk_checadas c SET empleado_id = NULL, es_excepcion = FALSE FROM chk_empleados_reloj er " &
                    "WHERE er.id=@id AND c.reloj_id = er.reloj_origen_id AND c.numero_checada::text = er.numero_checada::text " &
                    "AND c.empleado_id = er.empleado_id AND COALESCE(c.origen_registro,'RELOJ') <> 'MANUAL'; " &
                    "UPDATE chk_empleados_reloj SET empleado_id = NULL WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", empleadoRelojId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        RegistrarBitacora("DESHOMOLOGAR", "chk_empleados_reloj", empleadoRelojId, "")
    End Sub

    ''' <summary>Numeros sin homologar con el empleado activo que tiene ese mismo numero de
    ''' empleado, o ese mismo nombre.</summary>
    Public Function SugerirHomologaciones() As DataTable
        ' Joins on the same number or the same full name, ignoring case. A roster row appears once
        ' for each matching employee, 'Mismo numero' wins when both match, and a blank roster name
        ' never matches by name.
        Return NominaPos.ConsultarTabla(
            "SELECT er.id AS empleado_reloj_id, er.numero_checada, er.nombre AS nombre_en_reloj, COALESCE(r.nombre,'') AS reloj, " &
            "e.id AS empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "CASE WHEN TRIM(COALESCE(e.numero_empleado::text,'')) = er.numero_checada::text THEN 'Mismo numero' ELSE 'Mismo nombre' END AS motivo " &
            "FROM chk_empleados_reloj er LEFT JOIN chk_relojes r ON r.id = er.reloj_origen_id " &
            "JOIN nom_empleados e ON e.activo AND (TRIM(COALESCE(e.numero_empleado::text,'')) = er.numero_checada::text " &
            "  OR (TRIM(COALESCE(er.nombre,'')) <> '' AND UPPER(TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,''))) = UPPER(TRIM(er.nombre)))) " &
            "WHERE er.empleado_id IS NULL AND er.activo ORDER BY r.nombre, er.numero_checada")
    End Function

    ''' <summary>
    ''' Homologa solo lo seguro. Primero da de alta en el padron los numeros que tienen checadas
    ''' pero que el reloj no reporto (Creados); luego liga cada numero sin homologar al unico
    ''' empleado activo con ese numero de empleado (Vinculados) y le devuelve sus checadas. Los
    ''' que no tienen a nadie o tienen a varios quedan en SinResolver con el motivo.
    ''' relojId en 0 revisa todos los relojes.
    ''' </summary>
    Public Function HomologarAutomatico(relojId As Integer) As (Integer, Integer, Integer, Integer, List(Of (Integer, String, String)))
        ' The returned tuple is, in order: analyzed, linked, created, punches handed over, and the
        ' unresolved list of number, roster name and reason.
        Dim sinResolver As New List(Of (Integer, String, String))
        Dim analizados = 0, vinculados = 0, creados = 0, devueltas = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Step one adds nameless active roster rows for each distinct clock and number
                ' that has unowned punches but no roster row. These rows then take part in step
                ' two.
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO chk_empleados_reloj (reloj_origen_id, numero_checada, nombre, sucursal_id, activo) " &
                    "SELECT DISTINCT c.reloj_id, c.numero_checada, '', r.sucursal_id, TRUE FROM chk_checadas c JOIN chk_relojes r ON r.id = c.reloj_id " &
                    "WHERE c.empleado_id IS NULL AND c.numero_checada IS NOT NULL AND (@r = 0 OR c.reloj_id = @r) " &
                    "AND NOT EXISTS (SELECT 1 FROM chk_empleados_reloj x WHERE x.reloj_origen_id = c.reloj_id AND x.numero_checada::text = c.numero_checada::text)", cn, tx)
                    cmd.Parameters.AddWithValue("@r", relojId)
                    creados = cmd.ExecuteNonQuery()
                End Using
                Dim pendientes As New List(Of (Id As Integer, Numero As String, Nombre As String, Candidatos As Integer, EmpleadoId As Integer))
                ' For each unlinked active roster row, this counts the active employees whose
                ' employee number equals the clock number and takes the lowest id. That id is used
                ' only when the count is exactly 1.
                Using cmd As New NpgsqlCommand(
                    "SELECT er.id, er.numero_checada::text, COALESCE(er.nombre,''), " &
                    "(SELECT COUNT(*) FROM nom_empleados e WHERE e.activo AND TRIM(COALESCE(e.numero_empleado::text,'')) = er.numero_checada::text), " &
                    "(SELECT MIN(e.id) FROM nom_empleados e WHERE e.activo AND TRIM(COALESCE(e.numero_empleado::text,'')) = er.numero_checada::text) " &
                    "FROM chk_empleados_reloj er WHERE er.empleado_id IS NULL AND er.activo AND (@r = 0 OR er.reloj_origen_id = @r) ORDER BY er.id", cn, tx)
                    cmd.Parameters.AddWithValue("@r", relojId)
                    ' The rows are read fully into a list so the reader is closed before the
                    ' update commands run on the same connection.
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            pendientes.Add((rd.GetInt32(0), rd.GetString(1), rd.GetString(2), Convert.ToInt32(rd.GetValue(3)),
                                            If(rd.IsDBNull(4), 0, rd.GetInt32(4))))
                        End While
                    End Using
                End Using
                For Each p In pendientes
                    analizados += 1
                    Dim numero As Integer
                    ' A number that does not parse is reported as 0 in the unresolved list.
                    Integer.TryParse(p.Numero, numero)
                    If p.Candidatos = 0 Then
                        sinResolver.Add((numero, p.Nombre, "Ningun empleado activo tiene ese numero"))
                        Continue For
                    End If
                    ' An ambiguous number is never linked: two employees with number 15 produce
                    ' the reason "2 empleados activos tienen ese numero".
                    If p.Candidatos > 1 Then
                        sinResolver.Add((numero, p.Nombre, p.Candidatos & " empleados activos tienen ese numero"))
                        Continue For
                    End If
                    Using cmd As New NpgsqlCommand("UPDATE chk_empleados_reloj SET empleado_id=@e WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@e", p.EmpleadoId)
                        cmd.Parameters.AddWithValue("@id", p.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                    vinculados += 1
                    devueltas += DevolverChecadas(cn, tx, "er.id = @id", p.Id)
                Next
                ' One transaction covers the created rows, the links and the handovers, so any
                ' failure undoes the whole run.
                tx.Commit()
            End Using
        End Using
        Return (analizados, vinculados, creados, devueltas, sinResolver)
    End Function

    ' Las checadas sin dueno del numero y reloj del renglon homologado pasan a su empleado;
    ' las que caen en otra sucursal que la del empleado quedan marcadas como excepcion.
    Private Function DevolverChecadas(cn As NpgsqlConnection, tx As NpgsqlTransaction, condicion As String, id As Integer) As Integer
        ' The condicion text is pasted into the SQL and must refer to @id; callers pass "er.id =
        ' @id". The inner join to nom_empleados means an unlinked roster row moves nothing.
        ' es_excepcion is set when the employee's branch differs from the punch's clock branch,
        ' and is false when either is null.
        Using cmd As New NpgsqlCommand(
            "UPDATE chk_checadas c SET empleado_id = er.empleado_id, " &
            "es_excepcion = COALESCE(e.sucursal_id <> c.sucursal_reloj_id, FALSE) " &
            "FROM chk_empleados_reloj er JOIN nom_empleados e ON e.id = er.empleado_id " &
            "WHERE " & condicion & " AND c.empleado_id IS NULL AND c.reloj_id = er.reloj_origen_id " &
            "AND c.numero_checada::text = er.numero_checada::text", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    '----------------------------------------------------------------
    ' ENCARGADOS DE APERTURA Y APERTURAS
    '----------------------------------------------------------------

    Public Function ObtenerEncargadosApertura(sucursalId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only entries whose employee still exists in nom_empleados are listed, ordered by
            ' full name.
            Using cmd As New NpgsqlCommand(
                "SELECT ea.id, ea.empleado_id, COALESCE(e.numero_empleado::text,'') AS numero, " &
                "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, ea.activo " &
                "FROM chk_encargados_apertura ea JOIN nom_empleados e ON e.id = ea.empleado_id " &
                "WHERE ea.sucursal_id=@s ORDER BY empleado", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    Public Sub GuardarEncargadoApertura(sucursalId As Integer, empleadoId As Integer, activo As Boolean)
        If sucursalId <= 0 Then Throw New InvalidOperationException("Elige la sucursal.")
        If empleadoId <= 0 Then Throw New InvalidOperationException("Elige al empleado.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Two statements act as an upsert: an existing branch and employee pair gets its
            ' active flag updated, and the insert runs only if the pair is absent. Repeated calls
            ' keep one row per pair.
            Using cmd As New NpgsqlCommand(
                "UPDATE chk_encargados_apertura SET activo=@a WHERE sucursal_id=@s AND empleado_id=@e; " &
                "INSERT INTO chk_encargados_apertura (sucursal_id, empleado_id, activo) SELECT @s, @e, @a " &
                "WHERE NOT EXISTS (SELECT 1 FROM chk_encargados_apertura WHERE sucursal_id=@s AND empleado_id=@e)", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub QuitarEncargadoApertura(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Deletes by row id; an unknown id is ignored.
            Using cmd As New NpgsqlCommand("DELETE FROM chk_encargados_apertura WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Aperturas registradas, con la hora a la que debia abrir la sucursal (07:30 sin
    ''' configuracion) y los minutos que se paso.</summary>
    Public Function ObtenerAperturas(desde As Date, hasta As Date, sucursalId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The scheduled time is the branch's hora_entrada, or 07:30 without configuration.
            ' Minutes late are the floored difference in minutes, never negative: an opening at
            ' 07:42:50 against 07:30 gives 12, and 07:20 gives 0.
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, a.fecha, a.sucursal_id, COALESCE(s.nombre,'') AS sucursal, a.hora_apertura, a.empleado_id, " &
                "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                "COALESCE(sc.hora_entrada, TIME '07:30:00') AS hora_programada, " &
                "GREATEST(0, FLOOR(EXTRACT(EPOCH FROM (a.hora_apertura - COALESCE(sc.hora_entrada, TIME '07:30:00'))) / 60))::int AS minutos_tarde " &
                "FROM chk_aperturas_diarias a LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id " &
                "LEFT JOIN nom_empleados e ON e.id = a.empleado_id LEFT JOIN nom_sucursal_config sc ON sc.sucursal_id = a.sucursal_id " &
                "WHERE a.fecha BETWEEN @d AND @h " & If(sucursalId > 0, "AND a.sucursal_id=@s ", "") &
                Sesion.FragmentoFiltroSucursales("a.sucursal_id") & " ORDER BY a.fecha DESC, sucursal", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' BETWEEN includes both end dates, unlike the half-open ranges used for punches.
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    '----------------------------------------------------------------
    ' ADMS: relojes que empujan sus marcas al servidor
    '----------------------------------------------------------------

    Public Function ObtenerDispositivosAdms() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT d.id, d.sn, d.reloj_id, COALESCE(r.nombre,'') AS reloj, COALESCE(d.ip_origen,'') AS ip_origen, " &
            "d.ultima_conexion, d.ultima_checada, d.ultimo_heartbeat, COALESCE(d.total_registros,0) AS total_registros " &
            "FROM chk_adms_dispositivos d LEFT JOIN chk_relojes r ON r.id = d.reloj_id ORDER BY d.sn")
    End Function

    ''' <summary>Liga (o desliga, con relojId vacio) un dispositivo ADMS a un reloj del catalogo.</summary>
    Public Sub VincularDispositivoAdms(dispositivoId As Integer, relojId As Integer?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A Nothing relojId skips this check and stores NULL, which unlinks the device. Any
            ' other id must belong to an active clock.
            If relojId.HasValue AndAlso Escalar(cn, "SELECT 1 FROM chk_relojes WHERE id=@id AND activo", relojId.Value) Is Nothing Then
                Throw New InvalidOperationException("Ese checador no existe o esta inactivo.")
            End If
            Using cmd As New NpgsqlCommand("UPDATE chk_adms_dispositivos SET reloj_id=@r WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@r", If(relojId.HasValue, CObj(relojId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", dispositivoId)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ese dispositivo no existe.")
            End Using
        End Using
        RegistrarBitacora("VINCULAR_ADMS", "chk_adms_dispositivos", dispositivoId, If(relojId.HasValue, "Reloj " & relojId.Value, "Sin reloj"))
    End Sub

    ''' <summary>Pasa a chk_checadas las marcas ADMS del rango de los dispositivos ya ligados a un
    ''' reloj. Las que ya estan no se repiten. Devuelve cuantas entraron.</summary>
    Public Function IntegrarChecadasAdms(desde As Date, hasta As Date) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner join to the clock keeps only devices linked to a clock. The pin must be 1
            ' to 9 digits before it becomes the integer number, and a non-numeric mark type
            ' becomes 0. NOT EXISTS skips punches already stored for the same clock, number and
            ' time, so rerunning a range inserts only new ones.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO chk_checadas (reloj_id, numero_checada, empleado_id, fecha_hora, tipo_marca, origen_registro, sucursal_reloj_id, es_excepcion, fecha_descarga) " &
                "SELECT r.id, a.pin::text::integer, er.empleado_id, a.fecha_hora, " &
                "CASE WHEN a.tipo_marca::text ~ '^[0-9]+$' THEN a.tipo_marca::text::integer ELSE 0 END, 'ADMS', r.sucursal_id, " &
                "COALESCE(e.sucursal_id <> r.sucursal_id, FALSE), LOCALTIMESTAMP " &
                "FROM chk_checadas_adms a JOIN chk_adms_dispositivos d ON d.sn = a.sn JOIN chk_relojes r ON r.id = d.reloj_id " &
                "LEFT JOIN chk_empleados_reloj er ON er.reloj_origen_id = r.id AND er.numero_checada::text = a.pin::text AND er.activo " &
                "LEFT JOIN nom_empleados e ON e.id = er.empleado_id " &
                "WHERE a.fecha_hora >= @d AND a.fecha_hora < @h AND a.pin::text ~ '^[0-9]{1,9}$' " &
                "AND NOT EXISTS (SELECT 1 FROM chk_checadas c WHERE c.reloj_id = r.id AND c.numero_checada::text = a.pin::text AND c.fecha_hora = a.fecha_hora)", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' Half-open range as in ObtenerChecadas. The returned count is the number of
                ' punches actually inserted.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Function ObtenerTiposEmpleado() As DataTable
        Return NominaPos.ConsultarTabla("SELECT id, nombre FROM chk_tipos_empleado ORDER BY id")
    End Function

    Private Function Escalar(cn As NpgsqlConnection, sql As String, id As Integer, Optional tx As NpgsqlTransaction = Nothing) As Object
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
