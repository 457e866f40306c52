' Makes, rotates, uploads and logs database backups for the installation, keeping all settings in
' the single row id=1 of sis_config_respaldo. Every database call goes through Abrir, which on
' first use in the process creates or extends the tables. EjecutarRespaldo writes the file, prunes
' old ones, uploads through Subir and records one log row whose result (LOCAL, OK, PENDIENTE or
' ERROR) later drives ReintentarPendientes and both notices. ConsultarEstado caches the service's
' answer in the config row, and ObtenerAviso reads that cache. One HttpClient is shared by all
' requests.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Respaldo de la instalacion: a sus horas (sis_config_respaldo.respaldo_nube_horarios) el
''' servidor saca un pg_dump a la carpeta local, conserva los ultimos N y, si el servicio de
''' respaldos esta habilitado, lo sube con la clave de la instalacion. Lo que no se pudo subir
''' queda PENDIENTE y se reintenta. Cada intento queda en sis_respaldo_bitacora.
''' El servicio contesta GET {url}/estado y recibe PUT {url}/respaldos/{archivo}, con la clave en
''' el encabezado X-TELTAREL-Clave.
''' </summary>
Public Module RespaldoNubePos

    Public Class RespaldoNubeConfigDTO
        Public Property Habilitado As Boolean
        Public Property ServicioUrl As String = ""
        ''' <summary>Solo de entrada: vacia conserva la clave guardada.</summary>
        Public Property NuevaClave As String = ""
        ''' <summary>
        ''' ObtenerConfig fills this from whether the stored key is non-empty, so the key itself
        ''' never leaves the server.
        ''' </summary>
        Public Property ClaveConfigurada As Boolean
        Public Property IncluirLobs As Boolean = True
        Public Property Horarios As String = ""
        Public Property LocalCarpeta As String = ""
        ''' <summary>
        ''' GuardarConfig stores at least 1, and EjecutarRespaldo keeps that many newest files for
        ''' this database.
        ''' </summary>
        Public Property LocalConservar As Integer = 7
        Public Property UltimoRespaldo As Date?
        ''' <summary>Solo de salida: el servidor de base de datos de esta configuracion.</summary>
        Public Property ServidorConectadoA As String = ""
    End Class

    ''' <summary>
    ''' Most fields come from the service's JSON, read case-insensitively. Consultado and a local
    ''' Mensaje are set by ConsultarEstado itself.
    ''' </summary>
    Public Class RespaldoNubeEstadoDTO
        Public Property Consultado As Boolean
        Public Property Activo As Boolean
        Public Property Cliente As String = ""
        Public Property Equipo As String = ""
        Public Property Vence As Date?
        Public Property Mensaje As String = ""
        Public Property UsadoBytes As Long
        Public Property CuotaBytes As Long
        Public Property DisponibleBytes As Long
        Public Property MaxArchivoBytes As Long
    End Class

    Public Class RespaldoNubeAccionResponseDTO
        Public Property Exito As Boolean
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>Aviso para quien administra la base: vigencia del servicio o respaldos que fallan.</summary>
    Public Class RespaldoNubeAvisoDTO
        Public Property Mostrar As Boolean
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>El aviso de una vez al dia con el resultado de los respaldos de las ultimas 24 horas.</summary>
    Public Class AvisoRespaldoDiarioDTO
        Public Property Mostrar As Boolean
        Public Property Exito As Boolean
        Public Property Titulo As String = ""
        Public Property Texto As String = ""
    End Class

    ''' <summary>
    ''' EjecutarRespaldo uses this folder whenever the configured local folder is empty.
    ''' </summary>
    Public ReadOnly Property CarpetaLocalPorDefecto As String
        Get
            Return CarpetaMaquina.Carpeta("respaldos")
        End Get
    End Property

    ''' <summary>
    ''' The timeout is long because the same client uploads whole backup files in one PUT.
    ''' </summary>
    Private ReadOnly http As New HttpClient With {.Timeout = TimeSpan.FromMinutes(30)}
    ''' <summary>
    ''' Set only after every creation statement succeeds, so a failed run is retried on the next
    ''' Abrir.
    ''' </summary>
    Private _estructuraLista As Boolean

    Private Function Abrir() As NpgsqlConnection
        Dim cn = Conexion.ObtenerConexion()
        cn.Open()
        If Not _estructuraLista Then
            ' El respaldo es de la instalacion: con esquema de empresa su configuracion y su
            ' bitacora viven en global (ver MoverRespaldoAGlobal), no en la empresa.
            Dim g As String = If(String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo), "", "global.")
            ' Each statement is idempotent (IF NOT EXISTS, ON CONFLICT DO NOTHING), so a repeat
            ' run is harmless. The INSERT guarantees the row id=1 that every later query
            ' addresses.
            For Each orden In {
                "CREATE TABLE IF NOT EXISTS " & g & "sis_config_respaldo (id SERIAL PRIMARY KEY)",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_habilitado BOOLEAN DEFAULT FALSE",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_servicio_url TEXT",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_clave TEXT",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_horarios TEXT",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_ultimo_respaldo TIMESTAMP",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_vence DATE",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_activo BOOLEAN",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_estado_mensaje TEXT",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_nube_estado_consultado TIMESTAMP",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_local_carpeta TEXT",
                "ALTER TABLE " & g & "sis_config_respaldo ADD COLUMN IF NOT EXISTS respaldo_local_conservar INTEGER DEFAULT 7",
                "INSERT INTO " & g & "sis_config_respaldo (id) VALUES (1) ON CONFLICT (id) DO NOTHING",
                "CREATE TABLE IF NOT EXISTS " & g & "sis_respaldo_bitacora (id BIGSERIAL PRIMARY KEY, inicio TIMESTAMP NOT NULL DEFAULT NOW(), fin TIMESTAMP, " &
                    "disparador VARCHAR(20) NOT NULL DEFAULT 'HORARIO', horario VARCHAR(5), resultado VARCHAR(20) NOT NULL DEFAULT 'ERROR', mensaje TEXT, " &
                    "archivo VARCHAR(400), objeto VARCHAR(400), bytes BIGINT NOT NULL DEFAULT 0, base_datos VARCHAR(120), equipo VARCHAR(120))",
                "CREATE TABLE IF NOT EXISTS sis_respaldo_aviso_visto (usuario_id INTEGER PRIMARY KEY, fecha DATE NOT NULL)"}
                Using cmd As New NpgsqlCommand(orden, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            _estructuraLista = True
        End If
        Return cn
    End Function

    ''' <summary>
    ''' Returns "" when no key is stored. The caller supplies an already opened connection.
    ''' </summary>
    Private Function ClaveGuardada(cn As NpgsqlConnection) As String
        Using cmd As New NpgsqlCommand("SELECT COALESCE(respaldo_nube_clave,'') FROM sis_config_respaldo WHERE id=1", cn)
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    Public Function ObtenerConfig() As RespaldoNubeConfigDTO
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(respaldo_nube_habilitado,false), COALESCE(respaldo_nube_servicio_url,''), COALESCE(respaldo_nube_clave,'') <> '', " &
                    "COALESCE(respaldo_nube_horarios,''), COALESCE(respaldo_local_carpeta,''), COALESCE(respaldo_local_conservar,7), respaldo_nube_ultimo_respaldo " &
                    "FROM sis_config_respaldo WHERE id=1", cn)
                Using rd = cmd.ExecuteReader()
                    ' Filled before reading the row, so a missing row still returns defaults plus
                    ' the connected server, e.g. "localhost:5432/ventas".
                    Dim c As New RespaldoNubeConfigDTO With {.ServidorConectadoA = cn.Host & ":" & cn.Port & "/" & cn.Database}
                    If rd.Read() Then
                        ' Column 2 is the SQL comparison, a boolean telling only whether a key
                        ' exists.
                        c.Habilitado = rd.GetBoolean(0) : c.ServicioUrl = rd.GetString(1) : c.ClaveConfigurada = rd.GetBoolean(2)
                        c.Horarios = rd.GetString(3) : c.LocalCarpeta = rd.GetString(4) : c.LocalConservar = rd.GetInt32(5)
                        If Not rd.IsDBNull(6) Then c.UltimoRespaldo = rd.GetDateTime(6)
                    End If
                    Return c
                End Using
            End Using
        End Using
    End Function

    Public Sub GuardarConfig(c As RespaldoNubeConfigDTO)
        ' Blank entries are skipped, so "08:00, ,14:30" passes. hh\:mm needs two digits each, so
        ' "8:00" and "25:00" throw before anything is saved.
        For Each h In If(c.Horarios, "").Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
            Dim t As TimeSpan
            If Not TimeSpan.TryParseExact(h, "hh\:mm", Globalization.CultureInfo.InvariantCulture, t) Then Throw New ArgumentException("Horario invalido: " & h & " (usa HH:mm, separados por coma).")
        Next
        If c.Habilitado AndAlso String.IsNullOrWhiteSpace(c.ServicioUrl) Then Throw New ArgumentException("Falta la URL del servicio de respaldos.")
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("UPDATE sis_config_respaldo SET respaldo_nube_habilitado=@h, respaldo_nube_servicio_url=@u, respaldo_nube_horarios=@hor, " &
                    "respaldo_local_carpeta=@car, respaldo_local_conservar=@con" & If(String.IsNullOrWhiteSpace(c.NuevaClave), "", ", respaldo_nube_clave=@cla") & " WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@h", c.Habilitado)
                cmd.Parameters.AddWithValue("@u", If(c.ServicioUrl, "").Trim().TrimEnd("/"c))
                cmd.Parameters.AddWithValue("@hor", If(c.Horarios, "").Trim())
                cmd.Parameters.AddWithValue("@car", If(c.LocalCarpeta, "").Trim())
                ' Zero or negative values are stored as 1, so at least the newest file always
                ' survives pruning.
                cmd.Parameters.AddWithValue("@con", Math.Max(1, c.LocalConservar))
                If Not String.IsNullOrWhiteSpace(c.NuevaClave) Then cmd.Parameters.AddWithValue("@cla", c.NuevaClave.Trim())
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "sis_config_respaldo", 1, "Configuracion de respaldos")
    End Sub

    ''' <summary>
    ''' Blocks until the reply arrives. Every request carries the key in a header, and the caller
    ''' must dispose the returned response.
    ''' </summary>
    Private Function Peticion(metodo As HttpMethod, url As String, clave As String, Optional cuerpo As HttpContent = Nothing) As HttpResponseMessage
        Dim req As New HttpRequestMessage(metodo, url) With {.Content = cuerpo}
        req.Headers.Add("X-TELTAREL-Clave", clave)
        Return http.SendAsync(req).GetAwaiter().GetResult()
    End Function

    ''' <summary>Pregunta al servicio por la vigencia y la cuota. Sin url/clave usa las guardadas.</summary>
    Public Function ConsultarEstado(url As String, clave As String) As RespaldoNubeEstadoDTO
        Dim r As New RespaldoNubeEstadoDTO
        ' A blank url means "use the stored url and key", and only that mode writes the answer
        ' back to the config row.
        Dim guardar = String.IsNullOrWhiteSpace(url)
        Try
            If guardar Then
                Dim c = ObtenerConfig()
                url = c.ServicioUrl
                Using cn = Abrir()
                    clave = ClaveGuardada(cn)
                End Using
            End If
            ' This also covers a stored configuration with no URL or no key.
            If String.IsNullOrWhiteSpace(url) OrElse String.IsNullOrWhiteSpace(clave) Then
                r.Mensaje = "El servicio de respaldos no esta configurado."
                Return r
            End If
            Using resp = Peticion(HttpMethod.Get, url.TrimEnd("/"c) & "/estado", clave)
                Dim texto = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not resp.IsSuccessStatusCode Then
                    ' A non-2xx reply leaves Consultado False and puts the status code and body
                    ' text in Mensaje.
                    r.Mensaje = "El servicio contesto " & CInt(resp.StatusCode) & ": " & texto
                    Return r
                End If
                r = JsonSerializer.Deserialize(Of RespaldoNubeEstadoDTO)(texto, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                ' Consultado becomes True only after a 2xx reply deserializes. Any exception above
                ' leaves it False.
                r.Consultado = True
            End Using
        Catch ex As Exception
            r.Mensaje = "No se pudo consultar el servicio: " & ex.Message
        End Try
        ' Only a real answer about the stored configuration updates the cache, so failed queries
        ' or tests of unsaved values never overwrite the last known status.
        If guardar AndAlso r.Consultado Then
            ' A failure while caching is swallowed, and the caller still gets the service's
            ' answer.
            Try
                Using cn = Abrir()
                    Using cmd As New NpgsqlCommand("UPDATE sis_config_respaldo SET respaldo_nube_activo=@a, respaldo_nube_vence=@v, respaldo_nube_estado_mensaje=@m, respaldo_nube_estado_consultado=NOW() WHERE id=1", cn)
                        cmd.Parameters.AddWithValue("@a", r.Activo)
                        ' Only the date part of Vence is stored, to match the DATE column.
                        cmd.Parameters.AddWithValue("@v", If(r.Vence.HasValue, CObj(r.Vence.Value.Date), DBNull.Value))
                        cmd.Parameters.AddWithValue("@m", If(r.Mensaje, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
            End Try
        End If
        Return r
    End Function

    ''' <summary>
    ''' Tests the values typed in the form before saving. A blank NuevaClave falls back to the
    ''' stored key.
    ''' </summary>
    Public Function ProbarConexion(c As RespaldoNubeConfigDTO, ByRef mensaje As String) As Boolean
        Dim clave = If(c?.NuevaClave, "")
        If clave = "" Then
            Using cn = Abrir()
                clave = ClaveGuardada(cn)
            End Using
        End If
        Dim est = ConsultarEstado(If(c?.ServicioUrl, ""), clave)
        ' Without a URL, ConsultarEstado would have tested the stored configuration, so its result
        ' is replaced and a test with no URL always fails with this message.
        If String.IsNullOrWhiteSpace(c?.ServicioUrl) Then est = New RespaldoNubeEstadoDTO With {.Mensaje = "Falta la URL del servicio de respaldos."}
        mensaje = If(est.Consultado, If(est.Activo, "El servicio contesto: activo", "El servicio contesto: NO activo") &
                     If(est.Vence.HasValue, ", vigente hasta " & est.Vence.Value.ToString("dd/MM/yyyy"), "") & ".", est.Mensaje)
        ' True only when the service answered and reported itself active; an inactive answer still
        ' fills the message.
        Return est.Consultado AndAlso est.Activo
    End Function

    ''' <summary>Anota un intento en la bitacora; devuelve su id.</summary>
    Public Function AnotarBitacoraRespaldo(disparador As String, horario As String, resultado As String, mensaje As String,
                                           Optional archivo As String = Nothing, Optional bytes As Long = 0) As Long
        ' fin is set to NOW() on insert, so rows written here are never picked up by
        ' CerrarRespaldosInterrumpidos, which only closes rows with fin NULL.
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("INSERT INTO sis_respaldo_bitacora (disparador, horario, resultado, mensaje, archivo, bytes, base_datos, equipo, fin) " &
                    "VALUES (@d, @h, @r, @m, @a, @b, @bd, @eq, NOW()) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@d", disparador)
                ' An empty horario is stored as NULL, so manual runs never count as an attended
                ' schedule slot.
                cmd.Parameters.AddWithValue("@h", If(String.IsNullOrEmpty(horario), CObj(DBNull.Value), horario))
                cmd.Parameters.AddWithValue("@r", resultado)
                cmd.Parameters.AddWithValue("@m", If(mensaje, ""))
                ' Without a file name the row stays out of ReintentarPendientes, which needs
                ' archivo.
                cmd.Parameters.AddWithValue("@a", If(archivo Is Nothing, CObj(DBNull.Value), archivo))
                cmd.Parameters.AddWithValue("@b", bytes)
                cmd.Parameters.AddWithValue("@bd", Conexion.BaseDatos)
                cmd.Parameters.AddWithValue("@eq", Environment.MachineName)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>Los intentos que un paro del servidor dejo sin terminar.</summary>
    Public Function CerrarRespaldosInterrumpidos() As Integer
        ' Returns how many open rows were closed. The note is appended to any existing message
        ' rather than replacing it.
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("UPDATE sis_respaldo_bitacora SET fin=NOW(), resultado='INTERRUMPIDO', mensaje=COALESCE(mensaje,'') || ' El servidor se detuvo a medio respaldo.' WHERE fin IS NULL", cn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Any result counts, including ERROR. The day starts at midnight on the database clock, so a
    ''' slot already tried today is not run again.
    ''' </summary>
    Public Function HorariosYaAtendidosHoy() As HashSet(Of String)
        Dim r As New HashSet(Of String)
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT DISTINCT horario FROM sis_respaldo_bitacora WHERE horario IS NOT NULL AND inicio >= CURRENT_DATE", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Reads the stored URL and key on each call. mensaje is set only on failure.
    ''' </summary>
    Private Function Subir(ruta As String, ByRef mensaje As String) As Boolean
        Dim c = ObtenerConfig()
        Dim clave As String
        Using cn = Abrir()
            clave = ClaveGuardada(cn)
        End Using
        Try
            Using contenido As New StreamContent(File.OpenRead(ruta))
                ' The file name is URL-escaped as the last path segment, so the service receives
                ' only the name, not the local folder.
                Using resp = Peticion(HttpMethod.Put, c.ServicioUrl.TrimEnd("/"c) & "/respaldos/" & Uri.EscapeDataString(Path.GetFileName(ruta)), clave, contenido)
                    If resp.IsSuccessStatusCode Then Return True
                    mensaje = "El servicio no acepto el archivo (" & CInt(resp.StatusCode) & ")."
                End Using
            End Using
        Catch ex As Exception
            mensaje = "No se pudo subir: " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saca el respaldo a la carpeta local, borra los viejos que pasan de los que se conservan y, con
    ''' el servicio habilitado, lo sube. Devuelve True si el respaldo quedo (aunque la subida quede
    ''' pendiente, lo dice el mensaje).
    ''' </summary>
    Public Function EjecutarRespaldo(disparador As String, horario As String, ByRef mensaje As String) As Boolean
        Dim c = ObtenerConfig()
        Dim carpeta = If(c.LocalCarpeta <> "", c.LocalCarpeta, CarpetaLocalPorDefecto)
        Dim ruta As String = Nothing
        Dim bytes As Long
        Try
            Directory.CreateDirectory(carpeta)
            ' The fixed-width timestamp makes names sort in time order, e.g.
            ' "ventas_20240105_143000.backup".
            ruta = Path.Combine(carpeta, Conexion.BaseDatos & "_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".backup")
            bytes = AdminSistemaPos.GenerarRespaldoArchivo(ruta, True, True)
            ' Sorting names descending puts the newest first, and Skip keeps the newest N
            ' including the file just made. With N=7 and 9 matching files, the two oldest are
            ' deleted. The pattern only matches this database's files.
            For Each viejo In New DirectoryInfo(carpeta).GetFiles(Conexion.BaseDatos & "_*.backup").OrderByDescending(Function(f) f.Name).Skip(Math.Max(1, c.LocalConservar))
                viejo.Delete()
            Next
        Catch ex As Exception
            ' A failure while pruning also lands here, so the attempt is logged as ERROR even if
            ' the file was written.
            mensaje = "No se pudo sacar el respaldo: " & ex.Message
            AnotarBitacoraRespaldo(disparador, horario, "ERROR", mensaje, ruta)
            Return False
        End Try
        ' LOCAL means saved but not meant for upload because the service is disabled.
        Dim resultado = "LOCAL"
        ' Bytes over 1048576 gives megabytes: 52428800 bytes shows as 50.0 MB.
        mensaje = "Respaldo guardado en " & ruta & " (" & (bytes / 1048576.0).ToString("N1") & " MB)."
        If c.Habilitado Then
            Dim fallo As String = ""
            If Subir(ruta, fallo) Then
                resultado = "OK"
                mensaje &= " Subido al servicio."
            Else
                ' A PENDIENTE row keeps its file path, which is what lets ReintentarPendientes
                ' retry it.
                resultado = "PENDIENTE"
                mensaje &= " " & fallo & " Se reintenta despues."
            End If
        End If
        AnotarBitacoraRespaldo(disparador, horario, resultado, mensaje, ruta, bytes)
        ' The last-backup time is updated even when the upload is pending, since the local file
        ' exists.
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("UPDATE sis_config_respaldo SET respaldo_nube_ultimo_respaldo=NOW() WHERE id=1", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return True
    End Function

    Public Function GenerarYSubirRespaldo(ByRef mensaje As String) As Boolean
        ' Manual runs pass an empty slot, logged as NULL horario.
        Return EjecutarRespaldo("MANUAL", "", mensaje)
    End Function

    ''' <summary>Sube los respaldos que quedaron PENDIENTE y cuyo archivo sigue en disco.</summary>
    Public Function ReintentarPendientes() As Integer
        ' All pending rows are read first so the connection is closed before the slow uploads.
        Dim pendientes As New List(Of (Long, String))
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT id, archivo FROM sis_respaldo_bitacora WHERE resultado='PENDIENTE' AND archivo IS NOT NULL ORDER BY id", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        pendientes.Add((rd.GetInt64(0), rd.GetString(1)))
                    End While
                End Using
            End Using
        End Using
        Dim subidos As Integer = 0
        For Each p In pendientes
            Dim fallo As String = ""
            Dim existe = File.Exists(p.Item2)
            ' If the file exists but the upload fails, nothing is updated and the row stays
            ' PENDIENTE for the next call. A missing file falls through and is marked ERROR, so it
            ' is never retried again.
            If existe AndAlso Not Subir(p.Item2, fallo) Then Continue For
            Using cn = Abrir()
                Using cmd As New NpgsqlCommand("UPDATE sis_respaldo_bitacora SET resultado=@r, mensaje=COALESCE(mensaje,'') || @m WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@r", If(existe, "OK", "ERROR"))
                    cmd.Parameters.AddWithValue("@m", If(existe, " Subido al reintentar.", " El archivo ya no estaba para subirlo."))
                    cmd.Parameters.AddWithValue("@id", p.Item1)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Counts only successful uploads, not rows closed as ERROR.
            If existe Then subidos += 1
        Next
        Return subidos
    End Function

    Public Function ObtenerBitacoraRespaldos(desde As Date, hasta As Date) As DataTable
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT id, inicio, fin, disparador, COALESCE(horario,'') AS horario, resultado, COALESCE(mensaje,'') AS mensaje, " &
                    "COALESCE(archivo,'') AS archivo, bytes, COALESCE(base_datos,'') AS base_datos, COALESCE(equipo,'') AS equipo " &
                    "FROM sis_respaldo_bitacora WHERE inicio >= @d AND inicio < @h ORDER BY id DESC", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' The upper bound is the start of the day after hasta, so both end days are whole:
                ' 1st to 3rd covers until just before the 4th at 00:00.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Dim dt As New DataTable()
                Using rd = cmd.ExecuteReader()
                    dt.Load(rd)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks in priority order: a failed last attempt, then an inactive service, then an expiry
    ''' within 30 days. Only the single newest log row is considered.
    ''' </summary>
    Public Function ObtenerAviso() As RespaldoNubeAvisoDTO
        Dim a As New RespaldoNubeAvisoDTO
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(respaldo_nube_habilitado,false), respaldo_nube_activo, respaldo_nube_vence, " &
                    "(SELECT resultado FROM sis_respaldo_bitacora ORDER BY id DESC LIMIT 1) FROM sis_config_respaldo WHERE id=1", cn)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return a
                    Dim ultimo = If(rd.IsDBNull(3), "", rd.GetString(3))
                    If ultimo = "ERROR" OrElse ultimo = "INTERRUMPIDO" Then
                        a.Mostrar = True : a.Mensaje = "El ultimo respaldo no se pudo sacar. Revisa la bitacora de respaldos."
                    ElseIf rd.GetBoolean(0) AndAlso Not rd.IsDBNull(1) AndAlso Not rd.GetBoolean(1) Then
                        a.Mostrar = True : a.Mensaje = "El servicio de respaldos no esta activo."
                    ElseIf rd.GetBoolean(0) AndAlso Not rd.IsDBNull(2) AndAlso (rd.GetDateTime(2).Date - Date.Today).TotalDays <= 30 Then
                        a.Mostrar = True : a.Mensaje = "El servicio de respaldos vence el " & rd.GetDateTime(2).ToString("dd/MM/yyyy") & "."
                    End If
                End Using
            End Using
        End Using
        Return a
    End Function

    ''' <summary>Una vez al dia por usuario: como salieron los respaldos de las ultimas 24 horas.</summary>
    Public Function AvisoDiario(usuarioId As Integer) As AvisoRespaldoDiarioDTO
        Dim a As New AvisoRespaldoDiarioDTO
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM sis_respaldo_aviso_visto WHERE usuario_id=@u AND fecha=CURRENT_DATE", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                If cmd.ExecuteScalar() IsNot Nothing Then Return a
            End Using
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FILTER (WHERE resultado IN ('OK','LOCAL')), COUNT(*) FILTER (WHERE resultado='PENDIENTE'), " &
                    "COUNT(*) FILTER (WHERE resultado IN ('ERROR','INTERRUMPIDO')), MAX(inicio) FROM sis_respaldo_bitacora WHERE inicio >= NOW() - INTERVAL '24 hours'", cn)
                Using rd = cmd.ExecuteReader()
                    ' An aggregate with no GROUP BY always returns one row, so Read needs no
                    ' check.
                    rd.Read()
                    Dim ok = rd.GetInt64(0), pend = rd.GetInt64(1), mal = rd.GetInt64(2)
                    ' With no attempts in 24 hours there is no notice. This also keeps the NULL
                    ' MAX(inicio) from being read.
                    If ok + pend + mal = 0 Then Return a
                    a.Mostrar = True
                    ' Pending uploads do not count as failure; only ERROR or INTERRUMPIDO make it
                    ' unsuccessful.
                    a.Exito = mal = 0
                    a.Titulo = "Respaldos de la base"
                    a.Texto = "En las ultimas 24 horas: " & ok & " respaldo(s) bien" &
                              If(pend > 0, ", " & pend & " pendiente(s) de subir", "") &
                              If(mal > 0, ", " & mal & " con error", "") & ". Ultimo: " & rd.GetDateTime(3).ToString("dd/MM/yyyy HH:mm") & "."
                End Using
            End Using
        End Using
        Return a
    End Function

    ''' <summary>
    ''' An upsert keeps one row per user holding the last day seen, so the table grows only with
    ''' users.
    ''' </summary>
    Public Sub MarcarAvisoDiarioVisto(usuarioId As Integer)
        Using cn = Abrir()
            Using cmd As New NpgsqlCommand("INSERT INTO sis_respaldo_aviso_visto (usuario_id, fecha) VALUES (@u, CURRENT_DATE) ON CONFLICT (usuario_id) DO UPDATE SET fecha = EXCLUDED.fecha", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
