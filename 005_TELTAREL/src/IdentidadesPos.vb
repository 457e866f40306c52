Imports Npgsql

''' <summary>
''' Identidades globales de inicio de sesión: un usuario en el INICIO (global),
''' no en cada empresa. Su contraseña vive aquí (global.sis_identidades). Las
''' discrepancias con la clave de un esquema se reportan para resolver a mano.
''' La lista de empresas sale de global.sis_identidad_empresas (los esquemas en
''' que la persona existe).
''' </summary>
Public Module IdentidadesPos

    ''' <summary>
    ''' Autenticar returns this. TodasLasEmpresas lets TieneAcceso skip the per-schema links.
    ''' </summary>
    Public Class Identidad
        Public Property Id As Integer
        Public Property Usuario As String = ""
        Public Property Nombre As String = ""
        Public Property TodasLasEmpresas As Boolean
    End Class

    ''' <summary>
    ''' Estructura global (idempotente).
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        ' CITEXT makes usuario unique regardless of case. The citext type must already exist in
        ' the database, or this statement fails.
        Ej(cn, "CREATE TABLE IF NOT EXISTS global.sis_identidades (id SERIAL PRIMARY KEY, usuario CITEXT NOT NULL UNIQUE, password_hash VARCHAR(255) NOT NULL DEFAULT '', nombre VARCHAR(150) NOT NULL DEFAULT '', todas_las_empresas BOOLEAN NOT NULL DEFAULT FALSE, activo BOOLEAN NOT NULL DEFAULT TRUE, created_at TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP)")
        ' ON DELETE CASCADE drops an identity's company links along with it. The (identidad_id,
        ' esquema) key is what the ON CONFLICT clauses below target.
        Ej(cn, "CREATE TABLE IF NOT EXISTS global.sis_identidad_empresas (identidad_id INTEGER NOT NULL REFERENCES global.sis_identidades(id) ON DELETE CASCADE, esquema VARCHAR(63) NOT NULL, activo BOOLEAN NOT NULL DEFAULT TRUE, created_at TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (identidad_id, esquema))")
    End Sub

    ''' <summary>
    ''' Promueve a identidades globales a los usuarios que ya existen en un
    ''' esquema. Los nuevos adoptan su contraseña ACTUAL como la de su
    ''' identidad; los que ya tenían identidad conservan la suya. Devuelve las
    ''' DISCREPANCIAS (usuario cuya clave en ese esquema no es la de la
    ''' identidad), para resolverlas a mano. Idempotente.
    ''' </summary>
    Public Function PromoverUsuariosDelEsquema(cn As NpgsqlConnection, esquema As String) As List(Of String)
        Dim discrepancias As New List(Of String)
        If String.IsNullOrWhiteSpace(esquema) Then Return discrepancias
        ' Los usuarios del esquema.
        Dim usuarios As New List(Of (String, String, String))
        ' sis_usuarios is unqualified, so it is read from the connection's current schema. esquema
        ' only labels the links and messages, so cn must already point at that schema.
        Using cmd As New NpgsqlCommand("SELECT usuario::text, COALESCE(password_hash,''), COALESCE(nombre,'') FROM sis_usuarios WHERE activo ORDER BY id", cn)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read() : usuarios.Add((rdr.GetString(0).Trim(), rdr.GetString(1), rdr.GetString(2))) : End While
            End Using
        End Using
        For Each u In usuarios
            If u.Item1 = "" Then Continue For
            ' ¿Ya tiene identidad? (y su contraseña actual, para detectar
            ' discrepancia; informativo, NO se resuelve solo).
            Dim identidadId As Integer = 0
            Dim idHash As String = Nothing
            Using cmd As New NpgsqlCommand("SELECT id, password_hash FROM global.sis_identidades WHERE usuario = @u::citext", cn)
                cmd.Parameters.AddWithValue("@u", u.Item1)
                Using rdr = cmd.ExecuteReader()
                    If rdr.Read() Then identidadId = rdr.GetInt32(0) : idHash = rdr.GetString(1)
                End Using
            End Using
            ' A discrepancy is reported only for an existing identity whose hash differs, with
            ' neither hash empty. An empty hash on either side is neither reported nor changed
            ' here.
            If identidadId = 0 Then
                ' Nuevo: su identidad adopta la clave actual de su esquema.
                Using cmd As New NpgsqlCommand("INSERT INTO global.sis_identidades (usuario, password_hash, nombre) VALUES (@u, @h, @n) RETURNING id", cn)
                    cmd.Parameters.AddWithValue("@u", u.Item1) : cmd.Parameters.AddWithValue("@h", u.Item2) : cmd.Parameters.AddWithValue("@n", u.Item3)
                    identidadId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            ElseIf idHash <> u.Item2 AndAlso u.Item2 <> "" AndAlso idHash <> "" Then
                ' Ya tiene identidad con otra clave: se deja, pero se reporta.
                discrepancias.Add(u.Item1 & " (su clave en " & esquema & " no es la que quedo como suya)")
            End If
            ' Se enlaza al esquema aunque ya tuviera identidad (idempotente).
            Using cmd As New NpgsqlCommand("INSERT INTO global.sis_identidad_empresas (identidad_id, esquema) VALUES (@i, @e) ON CONFLICT (identidad_id, esquema) DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@i", identidadId) : cmd.Parameters.AddWithValue("@e", esquema) : cmd.ExecuteNonQuery()
            End Using
        Next
        Return discrepancias
    End Function

    ''' <summary>
    ''' ¿Hay identidades globales ya? (si no, el login usa el camino viejo
    ''' por-esquema).
    ''' </summary>
    Public Function HayIdentidades(cn As NpgsqlConnection) As Boolean
        Try
            Using cmd As New NpgsqlCommand("SELECT 1 FROM global.sis_identidades LIMIT 1", cn)
                ' Any error, such as the table not existing yet, counts as no identities.
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica usuario+contraseña contra la identidad global. Devuelve la
    ''' identidad si la contraseña hace MATCH; nada si no la hay o no coincide.
    ''' </summary>
    Public Function Autenticar(cn As NpgsqlConnection, usuario As String, password As String) As Identidad
        Dim idHash As String = Nothing
        Dim ident As Identidad = Nothing
        ' A missing user, an inactive identity and a wrong password all return Nothing, so callers
        ' cannot tell these cases apart.
        Using cmd As New NpgsqlCommand("SELECT id, usuario::text, nombre, todas_las_empresas, password_hash FROM global.sis_identidades WHERE usuario = @u::citext AND activo", cn)
            cmd.Parameters.AddWithValue("@u", If(usuario, "").Trim())
            Using rdr = cmd.ExecuteReader()
                If Not rdr.Read() Then Return Nothing
                ident = New Identidad With {.Id = rdr.GetInt32(0), .Usuario = rdr.GetString(1), .Nombre = rdr.GetString(2), .TodasLasEmpresas = rdr.GetBoolean(3)}
                idHash = rdr.GetString(4)
            End Using
        End Using
        If Not PasswordPos.Verificar(password, idHash) Then Return Nothing
        Return ident
    End Function

    ''' <summary>
    ''' ¿Tiene ACCESO a la empresa (esquema)? Los de "todas las empresas" pasan
    ''' todas; los demás, solo las ligadas. (La clave ya se verificó aparte;
    ''' esto solo autoriza el acceso.)
    ''' </summary>
    Public Function TieneAcceso(cn As NpgsqlConnection, identidadId As Integer, esquema As String, todas As Boolean) As Boolean
        If todas Then Return True
        Using cmd As New NpgsqlCommand("SELECT 1 FROM global.sis_identidad_empresas WHERE identidad_id = @i AND esquema = @e AND activo", cn)
            ' usuario is matched case-insensitively as citext elsewhere, but esquema is matched
            ' exactly after trimming.
            cmd.Parameters.AddWithValue("@i", identidadId) : cmd.Parameters.AddWithValue("@e", If(esquema, "").Trim())
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' REFLEJO: al crear/editar un usuario en un esquema (sobre la misma
    ''' conexión), mantiene su identidad global (usuario/hash/nombre) y la liga
    ''' a esa empresa. Si la base no tiene identidades, no toca (sigue el
    ''' camino viejo).
    ''' </summary>
    Public Sub ReflejarUsuario(cn As NpgsqlConnection, usuario As String, nombre As String, passwordHash As String)
        If String.IsNullOrWhiteSpace(usuario) OrElse Not HayIdentidades(cn) Then Exit Sub
        Dim identidadId As Integer
        ' In this upsert, an empty nombre keeps the stored one and a Nothing hash keeps the stored
        ' hash, but an empty-string hash does overwrite. A new identity created with Nothing gets
        ' ''. RETURNING gives the id on both the insert path and the update path.
        Using cmd As New NpgsqlCommand("INSERT INTO global.sis_identidades (usuario, password_hash, nombre) VALUES (@u, COALESCE(@h,''), @n) ON CONFLICT (usuario) DO UPDATE SET nombre = CASE WHEN EXCLUDED.nombre = '' THEN global.sis_identidades.nombre ELSE EXCLUDED.nombre END, password_hash = CASE WHEN @h IS NULL THEN global.sis_identidades.password_hash ELSE EXCLUDED.password_hash END RETURNING id", cn)
            cmd.Parameters.AddWithValue("@u", usuario.Trim())
            ' The Varchar type gives a NULL value a type, so COALESCE and the IS NULL test still
            ' work.
            cmd.Parameters.Add(New Npgsql.NpgsqlParameter("@h", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(passwordHash Is Nothing, CObj(DBNull.Value), passwordHash)})
            cmd.Parameters.AddWithValue("@n", If(nombre, ""))
            identidadId = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        ' current_schema() links the connection's schema, so cn must be pointed at the company
        ' whose user was saved.
        Using cmd As New NpgsqlCommand("INSERT INTO global.sis_identidad_empresas (identidad_id, esquema) VALUES (@i, current_schema()) ON CONFLICT (identidad_id, esquema) DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@i", identidadId) : cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Guarda la contraseña en la identidad global de un usuario. No crea la
    ''' fila (si no existe, no hace nada).
    ''' </summary>
    Public Sub GuardarPassword(cn As NpgsqlConnection, usuario As String, passwordHash As String)
        ' If the user has no row, zero rows change and no error is raised.
        Using cmd As New NpgsqlCommand("UPDATE global.sis_identidades SET password_hash = @h WHERE usuario = @u::citext", cn)
            cmd.Parameters.AddWithValue("@h", passwordHash) : cmd.Parameters.AddWithValue("@u", If(usuario, "").Trim())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Tras bajar los usuarios de una empresa: promueve a los nuevos y alinea
    ''' la clave de cada identidad con la de su usuario activo del esquema
    ''' (cuando este la tiene).
    ''' </summary>
    Public Sub AlinearConUsuariosBajados(cn As NpgsqlConnection, esquema As String)
        If String.IsNullOrWhiteSpace(esquema) OrElse Not HayIdentidades(cn) Then Exit Sub
        ' The discrepancy list is discarded here. The UPDATE below then settles those cases in
        ' favour of the schema's hash.
        PromoverUsuariosDelEsquema(cn, esquema)
        ' This reads the current schema's sis_usuarios. Empty hashes there never overwrite an
        ' identity, and IS DISTINCT FROM skips rows that are already equal.
        Using cmd As New NpgsqlCommand("UPDATE global.sis_identidades i SET password_hash = u.password_hash FROM sis_usuarios u WHERE u.usuario = i.usuario AND u.activo AND COALESCE(u.password_hash,'') <> '' AND i.password_hash IS DISTINCT FROM u.password_hash", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Ejecuta una sentencia.
    Private Sub Ej(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn) : cmd.ExecuteNonQuery() : End Using
    End Sub

End Module
