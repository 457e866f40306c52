' Builds the replication dashboard from the local database only, in three shapes chosen by the
' local site: APAGADO when none is configured, SATELITE showing just itself, or CENTRAL listing
' every remote site with its queue and quarantine counts. Every site row gets its state from
' EstadoDe, and Contar then tallies those states into the dashboard totals, so it must run after
' all rows are added. Bitacora reads the run log with an optional site filter and a clamped row
' limit. Existe guards the optional tables, so both queries still work on databases where those
' tables do not exist yet.
Imports Npgsql

''' <summary>
''' Lectura que alimenta el Centro de replicación: estado de la sincronización del sitio, el
''' principal con sus sucursales y la bitácora de corridas. Solo consulta la base local; no mueve
''' datos entre sitios.
''' </summary>
Public Module SincronizacionTablero

    ''' <summary>
    ''' Estado de la replicación del sitio. Sin configurar, papel APAGADO. Desde una sucursal, el
    ''' satélite con la última vez que estuvo en contacto y qué ha subido y recibido. Desde el
    ''' principal, las sucursales y cuantas están en línea, atrasadas, sin contacto o inactivas.
    ''' </summary>
    Public Function Obtener() As TableroReplicaDTO
        Dim t = New TableroReplicaDTO()
        Dim yo = SincronizacionPos.SitioLocal()
        ' With no local site, the dashboard comes back with only Papel and Motivo set, an empty
        ' site list and all counts at zero.
        If yo Is Nothing Then
            t.Papel = "APAGADO"
            t.Motivo = "Esta instalacion todavia no replica. Si es una sucursal, usa Replica > Conectar a un central; si es el principal, Replica > Nuevo sitio para dar de alta la primera sucursal."
            Return t
        End If
        t.LocalCodigo = yo.Codigo
        t.LocalNombre = yo.Nombre
        t.IntervaloSegundos = yo.IntervaloSegundos

        ' A satellite lists only its own row, and its state uses the same EstadoDe rule, so
        ' exactly one of the four counters ends up at 1.
        If Not yo.EsCentral Then
            t.Papel = "SATELITE"
            ' Estado is filled only on the satellite path; the central path leaves it Nothing.
            t.Estado = SincronizacionPos.ObtenerEstado()
            Dim s = New SitioTableroDTO With {
                .Codigo = yo.Codigo, .Nombre = yo.Nombre, .Activo = yo.Activo, .BloqueId = yo.BloqueId,
                .IntervaloSegundos = yo.IntervaloSegundos, .UltimaConexion = yo.UltimaConexion,
                .UltimaSubida = yo.UltimaSubida, .UltimaBajada = yo.UltimaBajada, .UltimoError = If(yo.UltimoError, ""),
                .VerificadoEn = yo.VerificadoEn, .Verificacion = If(yo.Verificacion, ""), .VerificacionOk = yo.VerificacionOk
            }
            s.Estado = EstadoDe(s.Activo, s.UltimaConexion, s.IntervaloSegundos)
            t.Sitios.Add(s)
            Contar(t)
            Return t
        End If

        t.Papel = "CENTRAL"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' When a table is missing, a literal 0 replaces its subquery, so the count columns
            ' keep positions 14 to 16 and the reader indexes below stay valid.
            Dim hayPush = Existe(cn, "sync_push_pendientes")
            Dim hayCua = Existe(cn, "sync_cuarentena")
            ' Por sitio: push en cola sin entregar (PENDIENTE/ENVIADO), push en ERROR y cuarentena
            ' sin resolver; si la tabla no existe, cero.
            Dim sql = "
SELECT s.codigo::text, s.nombre, s.activo, s.bloque_id, s.intervalo_segundos, s.ultima_conexion, s.ultima_subida, s.ultima_bajada, " &
"COALESCE(s.ultimo_error,''), COALESCE(NULLIF(s.url_sitio,''), NULLIF(s.ultima_ip,''), ''), " &
"s.verificado_en, COALESCE(s.verificacion,''), s.verificacion_ok, " &
"COALESCE((SELECT string_agg(su.nombre, ', ' ORDER BY su.nombre) FROM sync_sitio_sucursales ss " &
"          JOIN sis_sucursales su ON su.id = ss.sucursal_id WHERE ss.sitio_id = s.id), ''), " &
If(hayPush, "(SELECT COUNT(*) FROM sync_push_pendientes p WHERE p.destino_sitio_id = s.id AND p.estado IN ('PENDIENTE','ENVIADO')),", "0,") & " " &
If(hayPush, "(SELECT COUNT(*) FROM sync_push_pendientes p WHERE p.destino_sitio_id = s.id AND p.estado = 'ERROR'),", "0,") & " " &
If(hayCua, "(SELECT COUNT(*) FROM sync_cuarentena c WHERE c.sitio_id = s.id AND c.resuelto_en IS NULL)", "0") & "
FROM sync_sitios s WHERE NOT s.es_local ORDER BY s.codigo"
            Using cmd = New NpgsqlCommand(sql, cn)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' The indexes follow the SELECT order. Counts go through Convert.ToInt32
                        ' because COUNT(*) returns bigint. Direccion is the site URL, else the
                        ' last IP, else empty. A NULL verification result stays Nothing, meaning
                        ' no data.
                        Dim s = New SitioTableroDTO With {
                            .Codigo = r.GetString(0), .Nombre = r.GetString(1), .Activo = r.GetBoolean(2),
                            .BloqueId = r.GetInt32(3), .IntervaloSegundos = r.GetInt32(4),
                            .UltimaConexion = Fecha(r, 5), .UltimaSubida = Fecha(r, 6), .UltimaBajada = Fecha(r, 7),
                            .UltimoError = r.GetString(8), .Direccion = r.GetString(9), .VerificadoEn = Fecha(r, 10), .Verificacion = r.GetString(11),
                            .VerificacionOk = If(r.IsDBNull(12), CType(Nothing, Boolean?), r.GetBoolean(12)),
                            .Sucursales = r.GetString(13), .PushPendientes = Convert.ToInt32(r.GetValue(14)), .PushError = Convert.ToInt32(r.GetValue(15)), .Cuarentena = Convert.ToInt32(r.GetValue(16))
                        }
                        s.Estado = EstadoDe(s.Activo, s.UltimaConexion, s.IntervaloSegundos)
                        t.Sitios.Add(s)
                    End While
                End Using
            End Using
        End Using
        ' Motivo is set only for a central with no remote sites, since the query excludes the
        ' local site.
        Contar(t)
        If t.Sitios.Count = 0 Then t.Motivo = "Este es el principal y todavia no tiene sitios: usa Nuevo sitio para dar de alta la primera sucursal."
        Return t
    End Function

    ''' <summary>Interpreta el estado del sitio a partir de su última conexión y su intervalo.</summary>
    Public Function EstadoDe(activo As Boolean, ultimaConexion As DateTime?, intervaloSegundos As Integer) As String
        If Not activo Then Return "INACTIVO"
        If Not ultimaConexion.HasValue Then Return "SIN CONTACTO"
        ' The tolerance is three intervals, with the interval floored at 30 and the result floored
        ' at 600 seconds. Interval 120 gives max(600, 360) = 600. Interval 300 gives 900. Interval
        ' 10 gives max(600, 90) = 600, so the tolerance grows only for intervals above 200.
        Dim maxAtraso = Math.Max(600, 3 * Math.Max(30, intervaloSegundos))
        ' Elapsed time is measured against DateTime.Now, and a site exactly at the limit still
        ' counts as EN LINEA.
        Return If((DateTime.Now - ultimaConexion.Value).TotalSeconds <= maxAtraso, "EN LINEA", "ATRASADO")
    End Function

    ''' <summary>
    ''' Corridas de sincronización leídas de bitácora. Filtra por sitio si se indica.
    ''' </summary>
    Public Function Bitacora(sitioCodigo As String, limite As Integer) As List(Of BitacoraSyncDTO)
        Dim lista = New List(Of BitacoraSyncDTO)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A missing log table yields an empty list rather than a query error.
            If Not Existe(cn, "sync_bitacora") Then Return lista
            ' Rows with sitio_id 0 are labelled '(principal)'. Other ids with no matching site get
            ' an empty code. An empty filter returns all rows, and a non-empty one matches the
            ' code case-insensitively through citext.
            Dim sql = "
SELECT b.id, b.fecha_inicio, COALESCE(s.codigo::text, CASE WHEN b.sitio_id = 0 THEN '(principal)' ELSE '' END), b.operacion, b.estado,
       COALESCE(b.registros, 0), COALESCE(b.detalle, '')
FROM sync_bitacora b LEFT JOIN sync_sitios s ON s.id = b.sitio_id
WHERE (@s = '' OR s.codigo = @s::citext)
ORDER BY b.id DESC LIMIT @l"
            Using cmd = New NpgsqlCommand(sql, cn)
                ' A Nothing site code is treated as empty, and surrounding spaces are trimmed, so
                ' a blank filter returns every site.
                cmd.Parameters.AddWithValue("@s", If(sitioCodigo, "").Trim())
                ' The limit is clamped to 1..2000, so 0 becomes 1 and 5000 becomes 2000.
                cmd.Parameters.AddWithValue("@l", Math.Max(1, Math.Min(2000, limite)))
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New BitacoraSyncDTO With {
                            .Id = Convert.ToInt64(r.GetValue(0)), .Fecha = r.GetDateTime(1), .SitioCodigo = r.GetString(2),
                            .Operacion = r.GetString(3), .Estado = r.GetString(4), .Registros = Convert.ToInt32(r.GetValue(5)), .Detalle = r.GetString(6)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Private Sub Contar(t As TableroReplicaDTO)
        ' EstadoDe returns exactly one of these four strings, so each site is counted once and the
        ' four totals add up to Sitios.Count.
        t.EnLinea = t.Sitios.Where(Function(s) s.Estado = "EN LINEA").Count()
        t.Atrasados = t.Sitios.Where(Function(s) s.Estado = "ATRASADO").Count()
        t.SinContacto = t.Sitios.Where(Function(s) s.Estado = "SIN CONTACTO").Count()
        t.Inactivos = t.Sitios.Where(Function(s) s.Estado = "INACTIVO").Count()
    End Sub

    Private Function Fecha(r As NpgsqlDataReader, i As Integer) As DateTime?
        ' A NULL timestamp column becomes Nothing instead of throwing on GetDateTime.
        Return If(r.IsDBNull(i), CType(Nothing, DateTime?), r.GetDateTime(i))
    End Function

    Private Function Existe(cn As NpgsqlConnection, tabla As String) As Boolean
        ' to_regclass returns NULL for an unknown relation instead of raising an error, which
        ' makes it usable as an existence test.
        Using cmd = New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

End Module
