' Data access for HR minutes (rh_minutas) recorded against employees, run on PostgreSQL through
' Npgsql. It lists minutes with filters, loads one into an RhMinutaDTO, validates it and then
' inserts or updates it, attaches or returns a scanned file with its SHA-256, and soft-deletes
' through the activo flag. Each public method opens and closes its own connection. Every UPDATE
' matches only rows where activo is true, and when no row is affected it throws
' InvalidOperationException, so a minute that was given a baja can no longer be edited, scanned or
' given a baja again.
Imports System.Security.Cryptography
Imports Npgsql
Imports NpgsqlTypes

Public Module RhMinutasPos

    ''' <summary>
    ''' GuardarMinuta checks the trimmed, upper-cased tipo against this list, so " reunion" passes
    ''' and is stored as "REUNION".
    ''' </summary>
    Public ReadOnly TiposMinuta As String() = {
        "REUNION", "ENTREVISTA", "CONCILIACION", "ACTA ADMINISTRATIVA"}

    ''' <summary>
    ''' A zero empleadoId or sucursalId turns that filter off, and a Nothing date drops that bound.
    ''' Only active minutes are listed, newest first. Each row carries display text (fecha_texto,
    ''' firmada_texto, archivo) next to the raw columns.
    ''' </summary>
    Public Function ObtenerMinutas(empleadoId As Integer, sucursalId As Integer,
                                   desde As Date?, hasta As Date?) As DataTable
        Dim tabla As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The text from Sesion.FragmentoFiltroSucursales is joined into the WHERE clause right
            ' after the sucursal test.
            Using daLista As New NpgsqlDataAdapter("
SELECT m.id, m.empleado_id,
       TRIM(e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       COALESCE(s.nombre,'') AS sucursal,
       m.tipo, TO_CHAR(m.fecha,'DD/MM/YYYY') AS fecha_texto, m.fecha,
       COALESCE(TO_CHAR(m.hora,'HH24:MI'),'') AS hora,
       m.asunto, COALESCE(m.lugar,'') AS lugar,
       CASE WHEN m.firmada THEN 'Si' ELSE 'NO' END AS firmada_texto, m.firmada,
       TO_CHAR(m.compromiso_fecha,'DD/MM/YYYY') AS compromiso, m.compromiso_fecha,
       CASE WHEN m.archivo_blob IS NULL THEN '(sin escaneo)' ELSE COALESCE(m.archivo_nombre,'En la base') END AS archivo,
       (m.archivo_blob IS NOT NULL) AS tiene_archivo
FROM rh_minutas m
JOIN nom_empleados e ON e.id = m.empleado_id
LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id
WHERE m.activo
  AND (@emp = 0 OR m.empleado_id = @emp)
  AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
  AND (@desde IS NULL OR m.fecha >= @desde)
  AND (@hasta IS NULL OR m.fecha <= @hasta)
ORDER BY m.fecha DESC, m.id DESC", cn)
                daLista.SelectCommand.Parameters.AddWithValue("@emp", empleadoId)
                daLista.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                ' The type is given explicitly so that the parameter still has a Date type when it
                ' holds DBNull for the "@desde IS NULL" test.
                daLista.SelectCommand.Parameters.Add("@desde", NpgsqlDbType.Date).Value = If(desde.HasValue, CObj(desde.Value), DBNull.Value)
                daLista.SelectCommand.Parameters.Add("@hasta", NpgsqlDbType.Date).Value = If(hasta.HasValue, CObj(hasta.Value), DBNull.Value)
                daLista.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Returns Nothing if no row has that id. This query does not filter on activo, so a minute
    ''' that was given a baja still loads.
    ''' </summary>
    Public Function ObtenerMinuta(id As Integer) As RhMinutaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT id, empleado_id, tipo, fecha, hora, lugar, asunto, asistentes, antecedentes,
       desarrollo, acuerdos, compromiso_fecha, firmada
FROM rh_minutas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Dim m As New RhMinutaDTO With {
                        .Id = rd.GetInt32(0), .EmpleadoId = rd.GetInt32(1), .Tipo = rd.GetString(2),
                        .Fecha = rd.GetDateTime(3)}
                    ' Optional columns come back as "" for text and as Nothing for hora and
                    ' compromiso_fecha.
                    m.Hora = If(rd.IsDBNull(4), Nothing, CType(rd.GetTimeSpan(4), TimeSpan?))
                    m.Lugar = If(rd.IsDBNull(5), "", rd.GetString(5))
                    m.Asunto = rd.GetString(6)
                    m.Asistentes = If(rd.IsDBNull(7), "", rd.GetString(7))
                    m.Antecedentes = If(rd.IsDBNull(8), "", rd.GetString(8))
                    m.Desarrollo = If(rd.IsDBNull(9), "", rd.GetString(9))
                    m.Acuerdos = If(rd.IsDBNull(10), "", rd.GetString(10))
                    m.CompromisoFecha = If(rd.IsDBNull(11), Nothing, CType(rd.GetDateTime(11), Date?))
                    m.Firmada = rd.GetBoolean(12)
                    Return m
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Guarda y devuelve el Id.</summary>
    Public Function GuardarMinuta(m As RhMinutaDTO, usuarioId As Integer, usuario As String) As Integer
        ' All checks run before a connection opens. A Nothing Tipo becomes "" and fails the list
        ' check, which is what lets AgregarParametros call Trim on it later. A compromiso date
        ' equal to the fecha passes; a date one day earlier is rejected.
        If m.EmpleadoId <= 0 Then Throw New InvalidOperationException("Elige el empleado.")
        If String.IsNullOrWhiteSpace(m.Asunto) Then
            Throw New InvalidOperationException("El asunto es obligatorio: es lo unico que se lee en la lista.")
        End If
        If Not TiposMinuta.Contains((If(m.Tipo, "")).Trim().ToUpperInvariant()) Then
            Throw New InvalidOperationException("Tipo de minuta desconocido: " & m.Tipo & ".")
        End If
        ' An unset Date equals Nothing, which is 01/01/0001.
        If m.Fecha = Nothing Then Throw New InvalidOperationException("Captura la fecha de la minuta.")
        If m.CompromisoFecha.HasValue AndAlso m.CompromisoFecha.Value < m.Fecha Then
            Throw New InvalidOperationException("La fecha de compromiso no puede ser anterior a la de la minuta.")
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A positive Id means edit. The UPDATE never sets empleado_id, so the employee of an
            ' existing minute cannot be changed. Zero affected rows means the id is missing or the
            ' row is inactive.
            If m.Id > 0 Then
                Using cmd As New NpgsqlCommand("
UPDATE rh_minutas SET tipo=@tipo, fecha=@fecha, hora=@hora, lugar=@lugar, asunto=@asunto,
       asistentes=@asis, antecedentes=@ante, desarrollo=@des, acuerdos=@acu,
       compromiso_fecha=@comp, firmada=@firm, usuario_id=@uid, usuario=@usr,
       updated_at=CURRENT_TIMESTAMP
WHERE id=@id AND activo", cn)
                    AgregarParametros(cmd, m, usuarioId, usuario)
                    cmd.Parameters.AddWithValue("@id", m.Id)
                    If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Esa minuta ya fue dada de baja.")
                End Using
                Return m.Id
            End If

            Using cmd As New NpgsqlCommand("
INSERT INTO rh_minutas (empleado_id, tipo, fecha, hora, lugar, asunto, asistentes,
                        antecedentes, desarrollo, acuerdos, compromiso_fecha, firmada,
                        usuario_id, usuario)
VALUES (@emp, @tipo, @fecha, @hora, @lugar, @asunto, @asis, @ante, @des, @acu, @comp, @firm, @uid, @usr)
RETURNING id", cn)
                ' @emp is added only here because only the INSERT writes empleado_id.
                cmd.Parameters.AddWithValue("@emp", m.EmpleadoId)
                AgregarParametros(cmd, m, usuarioId, usuario)
                ' RETURNING id makes ExecuteScalar yield the new key.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by the INSERT and the UPDATE, so the parameter names here must match both SQL texts.
    ''' Blank optional texts are stored as NULL, and ObtenerMinuta turns them back into "".
    ''' </summary>
    Private Sub AgregarParametros(cmd As NpgsqlCommand, m As RhMinutaDTO,
                                  usuarioId As Integer, usuario As String)
        cmd.Parameters.AddWithValue("@tipo", m.Tipo.Trim().ToUpperInvariant())
        cmd.Parameters.AddWithValue("@fecha", m.Fecha)
        cmd.Parameters.AddWithValue("@hora", If(m.Hora.HasValue, CObj(m.Hora.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@lugar", TextoONulo(m.Lugar))
        cmd.Parameters.AddWithValue("@asunto", m.Asunto.Trim())
        cmd.Parameters.AddWithValue("@asis", TextoONulo(m.Asistentes))
        cmd.Parameters.AddWithValue("@ante", TextoONulo(m.Antecedentes))
        cmd.Parameters.AddWithValue("@des", TextoONulo(m.Desarrollo))
        cmd.Parameters.AddWithValue("@acu", TextoONulo(m.Acuerdos))
        cmd.Parameters.AddWithValue("@comp", If(m.CompromisoFecha.HasValue, CObj(m.CompromisoFecha.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@firm", m.Firmada)
        ' A usuarioId of zero or less is stored as NULL.
        cmd.Parameters.AddWithValue("@uid", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
        cmd.Parameters.AddWithValue("@usr", TextoONulo(usuario))
    End Sub

    ''' <summary>
    ''' Null, empty or whitespace text becomes DBNull; any other text is trimmed, so "  Sala 2 " is
    ''' stored as "Sala 2".
    ''' </summary>
    Private Function TextoONulo(v As String) As Object
        If String.IsNullOrWhiteSpace(v) Then Return DBNull.Value
        Return v.Trim()
    End Function

    ''' <summary>
    ''' Replaces any earlier scan of the same active minute. The 10 MB limit applies to the decoded
    ''' bytes: 10 * 1024 * 1024 = 10,485,760. Text that is not valid base64 makes
    ''' Convert.FromBase64String throw before any database work.
    ''' </summary>
    Public Sub AdjuntarEscaneo(minutaId As Integer, archivo As RhArchivoDTO)
        If archivo Is Nothing OrElse String.IsNullOrEmpty(archivo.ContenidoBase64) Then
            Throw New InvalidOperationException("No llego ningun archivo.")
        End If
        Dim datos() As Byte = Convert.FromBase64String(archivo.ContenidoBase64)
        If datos.Length > 10 * 1024 * 1024 Then
            Throw New InvalidOperationException(
                "El archivo pasa de 10 MB. Escanea en menor resolucion o en blanco y negro.")
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
UPDATE rh_minutas SET archivo_blob=@b, archivo_nombre=@n, archivo_bytes=@bytes,
       hash_sha256=@h, updated_at=CURRENT_TIMESTAMP
WHERE id=@id AND activo", cn)
                cmd.Parameters.AddWithValue("@b", datos)
                ' A Nothing name is stored as NULL, and ObtenerEscaneo then reports it as
                ' 'minuta.pdf'.
                cmd.Parameters.AddWithValue("@n", If(archivo.Nombre IsNot Nothing, CObj(archivo.Nombre), DBNull.Value))
                cmd.Parameters.AddWithValue("@bytes", datos.Length)
                cmd.Parameters.AddWithValue("@h", HashDe(datos))
                cmd.Parameters.AddWithValue("@id", minutaId)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Esa minuta ya fue dada de baja.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the digest as 64 lowercase hex characters with the dashes from BitConverter removed.
    ''' </summary>
    Private Function HashDe(datos() As Byte) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(datos)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>De regreso el archivo, o Nothing si nunca se escaneo.</summary>
    Public Function ObtenerEscaneo(minutaId As Integer) As RhArchivoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT archivo_blob, COALESCE(archivo_nombre,'minuta.pdf'), hash_sha256 FROM rh_minutas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", minutaId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    ' Returns Nothing both for an unknown id and for a minute with no stored file.
                    If Not rd.Read() OrElse rd.IsDBNull(0) Then Return Nothing
                    Dim datos() As Byte = CType(rd(0), Byte())
                    Return New RhArchivoDTO With {
                        .Nombre = rd.GetString(1),
                        .ContenidoBase64 = Convert.ToBase64String(datos),
                        .Bytes = datos.Length,
                        .HashSha256 = If(rd.IsDBNull(2), "", rd.GetString(2))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table with the reason, the user and the time. A reason is
    ''' required, and a second call on the same minute throws because of the activo guard.
    ''' </summary>
    Public Sub DarDeBajaMinuta(minutaId As Integer, motivo As String, usuario As String)
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Escribe por que se da de baja la minuta.")
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
UPDATE rh_minutas SET activo=false, baja_motivo=@m, baja_usuario=@u, baja_at=CURRENT_TIMESTAMP
WHERE id=@id AND activo", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@u", TextoONulo(usuario))
                cmd.Parameters.AddWithValue("@id", minutaId)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Esa minuta ya estaba dada de baja.")
            End Using
        End Using
    End Sub

End Module
