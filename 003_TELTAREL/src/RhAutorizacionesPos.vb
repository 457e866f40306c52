' Keeps an approval inbox in the rh_autorizaciones table and creates that table on demand before
' every statement, so each public method also works on a database where it does not exist yet.
' CrearSolicitudesPendientes copies active leave records whose incidence type requires
' authorization into the inbox as PENDIENTE rows. Listar and ContarPendientes read those rows.
' Resolver moves one row from PENDIENTE to APROBADA or RECHAZADA, and it can do so only once. The
' unique key (entidad, entidad_id, nivel) lets the copy step run again and again without
' duplicating requests.
Imports Npgsql

Namespace TELTAREL
''' <summary>
''' La bandeja de autorizaciones de incidencias de RH (rh_autorizaciones): cada permiso o falta
''' capturado (nom_permisos_empleados) cuyo tipo pide autorizacion (rh_incidencia_tipos) lleva una
''' solicitud PENDIENTE que alguien con el permiso aprueba o rechaza, con un comentario para el
''' empleado.
''' </summary>
Public Module RhAutorizacionesPos

    ''' <summary>
    ''' Uses CREATE TABLE IF NOT EXISTS, so it can run on every connection, and it must run before
    ''' any other statement on a fresh database. The UNIQUE constraint is what the ON CONFLICT
    ''' clause in CrearSolicitudesPendientes relies on.
    ''' </summary>
    Private Sub AsegurarTabla(cn As NpgsqlConnection)
        Using cmd As New NpgsqlCommand(
            "CREATE TABLE IF NOT EXISTS rh_autorizaciones (" &
            "id SERIAL PRIMARY KEY, entidad TEXT NOT NULL, entidad_id INTEGER NOT NULL, nivel INTEGER NOT NULL DEFAULT 1, " &
            "empleado_id INTEGER, sucursal_id INTEGER, incidencia TEXT, desde DATE, hasta DATE, dias NUMERIC(18,6) DEFAULT 0, " &
            "observaciones TEXT, estado VARCHAR(12) NOT NULL DEFAULT 'PENDIENTE', comentario TEXT, " &
            "resolvio_id INTEGER, resolvio TEXT, resuelto TIMESTAMP, solicitada TIMESTAMP NOT NULL DEFAULT NOW(), " &
            "UNIQUE (entidad, entidad_id, nivel))", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Solicitudes por estado ("" = todas) y sucursal (0 = todas), las mas recientes primero.</summary>
    Public Function Listar(estado As String, sucursalId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn)
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, a.estado, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
                "COALESCE(t.nombre, a.incidencia) AS incidencia, a.desde, a.hasta, a.dias, COALESCE(a.observaciones,'') AS observaciones, " &
                "COALESCE(a.comentario,'') AS comentario, COALESCE(a.resolvio,'') AS resolvio, a.resuelto, a.solicitada, " &
                "a.entidad, a.entidad_id, a.nivel " &
                "FROM rh_autorizaciones a LEFT JOIN nom_empleados e ON e.id = a.empleado_id " &
                "LEFT JOIN rh_incidencia_tipos t ON t.clave = a.incidencia " &
                "WHERE (@estado = '' OR a.estado = @estado) AND (@s = 0 OR a.sucursal_id = @s) " &
                "ORDER BY a.solicitada DESC, a.id DESC", cn)
                ' Trimmed and upper-cased so that " pendiente " matches the stored 'PENDIENTE'. A
                ' Nothing state becomes "", which the WHERE clause reads as no state filter.
                cmd.Parameters.AddWithValue("@estado", If(estado, "").Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim dt As New DataTable()
                Using rd = cmd.ExecuteReader()
                    dt.Load(rd)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts only PENDIENTE rows; a sucursalId of 0 counts every branch.
    ''' </summary>
    Public Function ContarPendientes(sucursalId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn)
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM rh_autorizaciones WHERE estado = 'PENDIENTE' AND (@s = 0 OR sucursal_id = @s)", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Pone en la bandeja los permisos activos cuyo tipo pide autorizacion y que aun no tienen
    ''' solicitud. Devuelve cuantas solicitudes creo.
    ''' </summary>
    Public Function CrearSolicitudesPendientes() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn)
            ' Each permission with estado ACTIVO, or with a null estado, whose type has
            ' requiere_autorizacion gets a level-1 request. ON CONFLICT DO NOTHING skips
            ' permissions that already have a row in any state, so an approved or rejected request
            ' is never reopened by a rerun.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO rh_autorizaciones (entidad, entidad_id, nivel, empleado_id, sucursal_id, incidencia, desde, hasta, dias, observaciones) " &
                "SELECT 'nom_permisos_empleados', p.id, 1, p.empleado_id, p.sucursal_id, p.tipo, p.fecha_inicio::date, p.fecha_fin::date, p.dias, p.observaciones " &
                "FROM nom_permisos_empleados p JOIN rh_incidencia_tipos t ON t.clave = p.tipo AND t.requiere_autorizacion " &
                "WHERE COALESCE(p.estado,'ACTIVO') = 'ACTIVO' " &
                "ON CONFLICT (entidad, entidad_id, nivel) DO NOTHING", cn)
                ' Rows skipped by the conflict clause are not counted, so a second run with no new
                ' permissions returns 0.
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>Aprueba o rechaza una solicitud pendiente; el comentario lo ve el empleado.</summary>
    Public Sub Resolver(id As Integer, estado As String, comentario As String, usuarioId As Integer, usuarioNombre As String)
        ' The state is checked before any connection is opened. After trimming and upper-casing,
        ' only APROBADA or RECHAZADA are accepted.
        Dim nuevo = If(estado, "").Trim().ToUpperInvariant()
        If nuevo <> "APROBADA" AndAlso nuevo <> "RECHAZADA" Then Throw New ArgumentException("El estado debe ser APROBADA o RECHAZADA.")
        ' A rejection needs a non-blank comment because the employee reads it; an approval may
        ' leave the comment empty.
        If nuevo = "RECHAZADA" AndAlso String.IsNullOrWhiteSpace(comentario) Then Throw New ArgumentException("Al rechazar escribe el motivo para el empleado.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn)
            Using cmd As New NpgsqlCommand(
                "UPDATE rh_autorizaciones SET estado = @e, comentario = @c, resolvio_id = @u, resolvio = @n, resuelto = NOW() " &
                "WHERE id = @id AND estado = 'PENDIENTE'", cn)
                cmd.Parameters.AddWithValue("@e", nuevo)
                cmd.Parameters.AddWithValue("@c", If(comentario, "").Trim())
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@n", If(usuarioNombre, ""))
                cmd.Parameters.AddWithValue("@id", id)
                ' Zero rows covers both an unknown id and an already resolved request; the code
                ' does not tell the two apart.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("La solicitud no existe o ya se resolvio.")
            End Using
        End Using
        ' The log entry is written only after the update succeeded, since a failure throws
        ' earlier. It records the comment untrimmed.
        Bitacora.RegistrarBitacora(If(nuevo = "APROBADA", "AUTORIZAR", "RECHAZAR"), "rh_autorizaciones", id, If(comentario, ""))
    End Sub

End Module
End Namespace
