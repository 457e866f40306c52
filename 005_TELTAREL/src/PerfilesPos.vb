' Stores and reads which forms may be opened, in PostgreSQL, at two levels: per profile in
' sis_perfil_permisos and as per-user overrides in sis_permisos that sit on top of the user's
' profile. Each routine opens its own connection from Conexion.ObtenerConexion, and only
' GuardarPerfil groups its writes in a transaction. The read functions list every active form with
' a resolved permission flag. The save routines take PermisoFormularioInfo lists with the same
' form id and flag pairs. For a user, an override wins, then the profile's value, then false.
Imports Npgsql

''' <summary>
''' One form id with its open flag, used as the input item by both save routines.
''' </summary>
Public Class PermisoFormularioInfo
    Public Property FormularioId As Integer
    Public Property Permiso As Boolean
End Class

Public Module PerfilesPos
    Public Function ObtenerPerfiles() As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Both flags are turned into 'Si'/'No' text in SQL, so those columns come back as
            ' strings, not Booleans.
            Using adapter As New NpgsqlDataAdapter("SELECT id, codigo, descripcion, pantalla_inicio, CASE WHEN es_administrador=true THEN 'Si' ELSE 'No' END es_administrador, CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo FROM sis_perfiles ORDER BY codigo", conn)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerFormulariosDePerfil(perfilId As Integer) As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The LEFT JOIN keeps every active form even when the profile has no row for it, and
            ' COALESCE reports those forms as false.
            Using adapter As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT f.id AS formulario_id, COALESCE(pp.puede_abrir,false) AS permiso, f.categoria AS modulo, f.nombre_formulario AS formulario, f.descripcion AS descripcion FROM sis_formularios f LEFT JOIN sis_perfil_permisos pp ON pp.formulario_id=f.id AND pp.perfil_id=@p WHERE f.activo=true ORDER BY f.categoria,f.descripcion", conn))
                adapter.SelectCommand.Parameters.AddWithValue("@p", perfilId)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' An id of 0 inserts a new profile, and any other id updates that row; the result is the
    ''' profile id plus a flag that is true only when the write hit a unique violation.
    ''' </summary>
    Public Function GuardarPerfil(
            id As Integer,
            codigo As String,
            descripcion As String,
            pantallaInicio As String,
            esAdministrador As Boolean,
            activo As Boolean,
            permisos As List(Of PermisoFormularioInfo)) As (perfilId As Integer, codigoDuplicado As Boolean)

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using tx = conn.BeginTransaction()
                Dim esNuevo = (id = 0)
                Dim sql = If(esNuevo,
                    "INSERT INTO sis_perfiles(codigo,descripcion,pantalla_inicio,es_administrador,activo) VALUES(@c,@d,@p,@a,@act)",
                    "UPDATE sis_perfiles SET codigo=@c::citext,descripcion=@d,pantalla_inicio=@p,es_administrador=@a,activo=@act WHERE id=@id")
                Dim perfilId = id
                Using cmd As New NpgsqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@c", codigo.Trim())
                    cmd.Parameters.AddWithValue("@d", descripcion.Trim())
                    cmd.Parameters.AddWithValue("@p", pantallaInicio)
                    cmd.Parameters.AddWithValue("@a", esAdministrador)
                    cmd.Parameters.AddWithValue("@act", activo)
                    ' SqlState 23505 is PostgreSQL's unique violation; returning here skips
                    ' Commit, so nothing from this call is kept and the caller gets (0, True).
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As PostgresException When ex.SqlState = "23505"
                        Return (0, True)
                    End Try
                    ' For an update the id passed in is kept; for an insert the new id is read
                    ' back through the command that just ran.
                    If esNuevo Then perfilId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                End Using

                ' Estado anterior por formulario
                Dim anteriores As New Dictionary(Of Integer, Boolean)
                ' Only an existing profile has earlier rows to load, so for a new one the
                ' dictionary stays empty.
                If Not esNuevo Then
                    Using cmd As New NpgsqlCommand("SELECT formulario_id, puede_abrir FROM sis_perfil_permisos WHERE perfil_id=@p", conn)
                        cmd.Parameters.AddWithValue("@p", perfilId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                anteriores(dr.GetInt32(0)) = dr.GetBoolean(1)
                            End While
                        End Using
                    End Using
                End If

                ' A form with no earlier row counts as false, so with earlier {5: true}, the input
                ' [5: true, 7: false] gives no change, while [7: true] does.
                Dim algunCambio = permisos.Any(Function(p) (anteriores.ContainsKey(p.FormularioId) AndAlso anteriores(p.FormularioId)) <> p.Permiso)

                For Each p In permisos
                    ' Each listed form is upserted one by one, so forms left out of the list keep
                    ' whatever row they already had.
                    Using cmd As New NpgsqlCommand("INSERT INTO sis_perfil_permisos(perfil_id,formulario_id,puede_abrir) VALUES(@p, @f, @a) ON CONFLICT (perfil_id,formulario_id) DO UPDATE SET puede_abrir=@a", conn)
                        cmd.Parameters.AddWithValue("@p", perfilId)
                        cmd.Parameters.AddWithValue("@f", p.FormularioId)
                        cmd.Parameters.AddWithValue("@a", p.Permiso)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Perfil nuevo -> siempre tiene el set por defecto
                If esNuevo Then
                    ' This runs after the caller's list, so on a new profile the forms named in
                    ' PerfilesDeFabrica.HerramientasDeConsulta end up true even if the list set
                    ' them false.
                    Using cmd As New NpgsqlCommand("INSERT INTO sis_perfil_permisos(perfil_id,formulario_id,puede_abrir) SELECT @p, f.id, true FROM sis_formularios f WHERE f.nombre_formulario = ANY(@n::citext[]) ON CONFLICT (perfil_id,formulario_id) DO UPDATE SET puede_abrir=true", conn)
                        cmd.Parameters.AddWithValue("@p", perfilId)
                        cmd.Parameters.AddWithValue("@n", PerfilesDeFabrica.HerramientasDeConsulta)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Solo quitar es_sistema si el grant es de verdad un cambio
                If algunCambio AndAlso Not esNuevo Then
                    ' es_sistema is cleared only when an edit changed at least one permission;
                    ' saving identical permissions, or changing only the profile fields, keeps the
                    ' flag.
                    Using cmd As New NpgsqlCommand("UPDATE sis_perfiles SET es_sistema=false WHERE id=@id AND es_sistema=true", conn)
                        cmd.Parameters.AddWithValue("@id", perfilId)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
                Return (perfilId, False)
            End Using
        End Using
    End Function

    Public Function ObtenerPermisosDeUsuario(usuarioId As Integer) As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' With an override false and the profile true, the result is false; with no override
            ' and the profile true, it is true. For an unknown user id the profile join finds
            ' nothing, so only override rows can make a flag true.
            Using adapter As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT f.id formulario_id, COALESCE(p.puede_abrir, pp.puede_abrir, false) permiso, f.categoria modulo, f.nombre_formulario formulario, f.descripcion FROM sis_formularios f LEFT JOIN sis_permisos p ON p.formulario_id=f.id AND p.usuario_id=@u LEFT JOIN sis_usuarios u ON u.id=@u LEFT JOIN sis_perfil_permisos pp ON pp.formulario_id=f.id AND pp.perfil_id=u.perfil_id WHERE f.activo=true ORDER BY f.categoria,f.descripcion", conn))
                adapter.SelectCommand.Parameters.AddWithValue("@u", usuarioId)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Sub GuardarPermisosUsuario(usuarioId As Integer, permisos As List(Of PermisoFormularioInfo))
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim perfilPermisos As New HashSet(Of Integer)
            ' Collects the forms the user's profile grants, ignoring profile rows where
            ' puede_abrir is false.
            Using cmd As New NpgsqlCommand("SELECT pp.formulario_id FROM sis_perfil_permisos pp JOIN sis_usuarios u ON u.perfil_id=pp.perfil_id WHERE u.id=@u AND pp.puede_abrir", conn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : perfilPermisos.Add(dr.GetInt32(0)) : End While
                End Using
            End Using
            For Each p In permisos
                ' When the requested flag matches the profile's, the override is deleted so the
                ' user follows the profile again; otherwise it is stored. For example, if the
                ' profile grants form 3, a request of true deletes the override and a request of
                ' false saves false. These statements run outside a transaction, so a failure
                ' partway keeps the earlier changes.
                If p.Permiso = perfilPermisos.Contains(p.FormularioId) Then
                    Using cmd As New NpgsqlCommand("DELETE FROM sis_permisos WHERE usuario_id=@u AND formulario_id=@f", conn)
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.AddWithValue("@f", p.FormularioId)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    Using cmd As New NpgsqlCommand("INSERT INTO sis_permisos(usuario_id,formulario_id,puede_abrir) VALUES(@u, @f, @p) ON CONFLICT (usuario_id,formulario_id) DO UPDATE SET puede_abrir=@p", conn)
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.AddWithValue("@f", p.FormularioId)
                        cmd.Parameters.AddWithValue("@p", p.Permiso)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
    End Sub

End Module
