' Reads and writes the user catalogue in PostgreSQL through Npgsql: employees that can be linked,
' the user grid, per-branch role flags and per-warehouse access for the edit form, and the save of
' a user together with its branch and warehouse pivot rows. Each public method opens its own
' connection from Conexion, except AsignarAlmacenPredeterminado, which works on a connection the
' caller has already opened. Both the password change and the save push username, name and hash to
' IdentidadesPos.ReflejarUsuario on the same connection, after the sis_usuarios write.
' GuardarUsuario ends by calling AsignarAlmacenPredeterminado, so a saved user left without any
' warehouse gets one from its branches.
Imports Npgsql

''' <summary>Catálogo de usuarios del sistema. Cada usuario se liga a un empleado.
''' Con IdentidadesPos, los cambios se reflejan en la vista corporativa de usuarios.</summary>
Partial Public Module UsuariosPos

    ''' <summary>Empleados disponibles para ligar un usuario (activos).</summary>
    Public Function ObtenerEmpleadosParaUsuario() As List(Of EmpleadoLigableDTO)
        Dim lista As New List(Of EmpleadoLigableDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' COALESCE(activo,true) counts employees with a NULL flag as active. The COALESCEs
            ' make every column non-NULL for the reader, and TRIM drops the joining space when one
            ' name part is empty.
            Using cmd As New NpgsqlCommand("SELECT id, TRIM(COALESCE(nombre,'') || ' ' || COALESCE(apellido,'')) nom, COALESCE(numero_empleado,'') num FROM nom_empleados WHERE COALESCE(activo,true) ORDER BY nombre, apellido", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim num = dr.GetString(2)
                        ' The employee number becomes a prefix only when present, e.g. "E12" and
                        ' "Ana Ruiz" give "E12 - Ana Ruiz", while an empty number gives just "Ana
                        ' Ruiz".
                        lista.Add(New EmpleadoLigableDTO With {.Id = dr.GetInt32(0), .Descripcion = If(num.Length > 0, num & " - ", "") & dr.GetString(1)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Cambia la contraseña del propio usuario (por id de sesión).
    ''' Verifica la contraseña actual (default-deny), valida la política
    ''' y refleja el nuevo hash en la vista corporativa mediante IdentidadesPos.</summary>
    Public Sub CambiarMiPassword(usuarioId As Integer, actual As String, nueva As String)
        ' An id of 0 is treated as having no logged-in user.
        If usuarioId = 0 Then Throw New InvalidOperationException("No hay sesion activa.")
        Dim usuario As String, nombre As String, hashActual As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active users qualify, so a deactivated account gets "Usuario no encontrado".
            ' The cast to text lets the reader return the login as a plain String.
            Using cmd As New NpgsqlCommand("SELECT usuario::text, nombre, password_hash FROM sis_usuarios WHERE id=@id AND activo", cn)
                cmd.Parameters.AddWithValue("@id", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("Usuario no encontrado.")
                    ' A NULL stored hash is handed to Verificar as an empty string, not as
                    ' Nothing.
                    usuario = dr.GetString(0) : nombre = dr.GetString(1) : hashActual = If(dr.IsDBNull(2), "", dr.GetString(2))
                End Using
            End Using
            ' default-deny: la contrasena actual debe ser correcta
            If Not PasswordPos.Verificar(actual, hashActual) Then Throw New InvalidOperationException("La contrasena actual no es correcta.")
            ' The policy is checked before the equality test, so a new password that breaks policy
            ' reports the policy error first.
            PasswordPos.ValidarPolitica(usuario, nueva)
            ' Ordinal comparison with Nothing treated as empty; it runs only after the current
            ' password has been verified.
            If String.Equals(If(actual, ""), If(nueva, ""), StringComparison.Ordinal) Then Throw New InvalidOperationException("La contrasena nueva debe ser distinta de la actual.")
            ' The hash is computed once and the same value is both stored and reflected, so both
            ' places hold an identical hash.
            Dim nuevoHash = PasswordPos.Hashear(nueva)
            Using cmd As New NpgsqlCommand("UPDATE sis_usuarios SET password_hash=@p WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@p", nuevoHash) : cmd.Parameters.AddWithValue("@id", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
            ' Reflejo en la vista corporativa
            IdentidadesPos.ReflejarUsuario(cn, usuario, nombre, nuevoHash)
        End Using
        ' Logging happens after the connection is closed, and any failure in it is swallowed so
        ' the password change is not reported as failed.
        Try : Bitacora.RegistrarBitacora("CAMBIAR_PASSWORD", "sis_usuarios", usuarioId, "Cambio su propia contrasena") : Catch : End Try
    End Sub

    ''' <summary>Devuelve DataTable con todos los usuarios para el grid del CRUD.</summary>
    Public Function ObtenerGrid() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' 'Si'/'No' text replaces the two booleans, perfil_id and empleado_id show 0 for NULL,
            ' and users flagged es_prueba are hidden (NULL counts as not a test user). The license
            ' fragment is appended directly after that condition, so it has to carry its own
            ' leading connector or be empty.
            Dim sql = "SELECT u.id,u.nombre,u.usuario,COALESCE(s.nombre,'') sucursal,u.sucursal_id," &
                      "CASE WHEN u.acceso_todas_sucursales=true THEN 'Si' ELSE 'No' END todas," &
                      "CASE WHEN u.activo=true THEN 'Si' ELSE 'No' END activo," &
                      "COALESCE(u.perfil_id,0) perfil_id," &
                      "COALESCE(u.empleado_id,0) empleado_id," &
                      "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) empleado " &
                      "FROM sis_usuarios u LEFT JOIN sis_sucursales s ON s.id=u.sucursal_id " &
                      "LEFT JOIN nom_empleados e ON e.id=u.empleado_id " &
                      "WHERE NOT COALESCE(u.es_prueba,false)" & ModulosPorCategoria.FiltroUsuariosPorLicencia("u") & " " &
                      "ORDER BY u.nombre"
            ' The DataTable columns take the SQL aliases as names.
            Using da As New NpgsqlDataAdapter(sql, cn) : da.Fill(dt) : End Using
        End Using
        Return dt
    End Function

    ''' <summary>Sucursales activas con las que el usuario tiene o puede obtener rol (cajero/supervisor/gerente).</summary>
    Public Function ObtenerSucursalesConRol(usuarioId As Integer) As List(Of SucursalRolDTO)
        Dim lista As New List(Of SucursalRolDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Every active branch is returned whether assigned or not. The user filter sits in the
            ' LEFT JOIN's ON clause, not in WHERE, so unassigned branches come back with asignada
            ' 0 and all role flags false. A NULL empresa_id is reported as 1.
            Using cmd As New NpgsqlCommand("SELECT s.id sucursal_id, s.nombre, " &
                "CASE WHEN us.usuario_id IS NULL THEN 0 ELSE 1 END asignada, COALESCE(us.es_cajero,false) es_cajero, COALESCE(us.es_supervisor_caja,false) es_supervisor_caja, COALESCE(us.es_gerente,false) es_gerente, COALESCE(s.empresa_id,1) empresa_id FROM sis_sucursales s " &
                "LEFT JOIN sis_usuario_sucursales us ON us.sucursal_id = s.id AND us.usuario_id = @u " &
                "WHERE s.activo=true ORDER BY s.nombre", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Convert.ToBoolean reads both the integer asignada column and the boolean
                        ' role columns.
                        lista.Add(New SucursalRolDTO With {.SucursalId = dr.GetInt32(0), .Nombre = dr.GetString(1),
                                                           .Asignada = Convert.ToBoolean(dr.GetValue(2)), .EsCajero = Convert.ToBoolean(dr.GetValue(3)),
                                                           .EsSupervisorCaja = Convert.ToBoolean(dr.GetValue(4)),
                                                           .EsGerente = Convert.ToBoolean(dr.GetValue(5)),
                                                           .EmpresaId = dr.GetInt32(6)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Todos los almacenes activos (agrupados por sucursal) con la marca de si el
    ''' usuario puede VER/operar sobre él — para el check-list de acceso por almacén.</summary>
    Public Function ObtenerAlmacenesConAcceso(usuarioId As Integer) As List(Of AlmacenAccesoDTO)
        Dim lista As New List(Of AlmacenAccesoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' As with branches, the user filter lives in the join so every active warehouse is
            ' listed. Warehouses without a branch are grouped under '(Sin sucursal)', and the
            ' order is branch name, then orden, then warehouse name.
            Using cmd As New NpgsqlCommand("SELECT a.id almacen_id, COALESCE(s.nombre,'(Sin sucursal)') sucursal, a.nombre, " &
                "CASE WHEN ua.usuario_id IS NULL THEN 0 ELSE 1 END asignada " &
                "FROM cat_almacenes a LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id " &
                "LEFT JOIN sis_usuario_almacenes ua ON ua.almacen_id = a.id AND ua.usuario_id = @u " &
                "WHERE a.activo=true ORDER BY sucursal, a.orden, a.nombre", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New AlmacenAccesoDTO With {.AlmacenId = dr.GetInt32(0), .Sucursal = dr.GetString(1),
                                                             .Nombre = dr.GetString(2), .Asignada = Convert.ToBoolean(dr.GetValue(3))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Asegura que cada usuario tenga al menos su almacén por
    ''' defecto (el activo más bajo de su sucursal) después de guardar altas/cambios. No toca a
    ''' quienes ya tienen algún almacén. Si se pasa usuarioId, sólo a ese usuario.</summary>
    Public Function AsignarAlmacenPredeterminado(cn As NpgsqlConnection, Optional usuarioId As Integer? = Nothing) As Integer
        ' Candidate pairs are the user's main branch plus every branch in sis_usuario_sucursales
        ' (UNION removes repeats). For each pair it inserts the lowest-id active warehouse of that
        ' branch. Users who already have any warehouse are skipped, as are branches with no active
        ' warehouse, so no NULL almacen_id is inserted. NOT EXISTS is checked against the rows
        ' present before this INSERT, so a user with main branch 2 and extra branch 5 gets one
        ' warehouse from each. The JOIN drops pivot rows whose user no longer exists. Returns the
        ' number of rows inserted.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id)
             SELECT DISTINCT us.usuario_id,
                    (SELECT a.id FROM cat_almacenes a WHERE a.activo AND a.sucursal_id = us.sucursal_id ORDER BY a.id LIMIT 1)
               FROM (SELECT id AS usuario_id, sucursal_id FROM sis_usuarios WHERE sucursal_id IS NOT NULL
                     UNION SELECT usuario_id, sucursal_id FROM sis_usuario_sucursales) us
               JOIN sis_usuarios u ON u.id = us.usuario_id
              WHERE (@u::int IS NULL OR us.usuario_id = @u)
                AND NOT EXISTS (SELECT 1 FROM sis_usuario_almacenes x WHERE x.usuario_id = us.usuario_id)
                AND EXISTS (SELECT 1 FROM cat_almacenes a WHERE a.activo AND a.sucursal_id = us.sucursal_id)
             ON CONFLICT DO NOTHING", cn)
            ' The parameter is typed as Integer so that NULL still has a type for @u::int IS NULL.
            ' Passing no id processes every user.
            cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(usuarioId.HasValue, CType(usuarioId.Value, Object), DBNull.Value)})
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Inserts when Id is 0 and updates otherwise, then syncs the corporate view, branch roles and
    ''' warehouse access, and returns the user's id.
    ''' </summary>
    Public Function GuardarUsuario(dto As UsuarioGuardarDTO) As Integer
        Dim esNuevo = dto.Id = 0
        ' Reglas de política: valida la contraseña al crear O cuando llega una nueva en edición.
        If esNuevo OrElse Not String.IsNullOrWhiteSpace(dto.Password) Then PasswordPos.ValidarPolitica(dto.Usuario, dto.Password)
        Dim sql As String
        If esNuevo Then
            sql = "INSERT INTO sis_usuarios(nombre,usuario,password_hash,activo,sucursal_id,acceso_todas_sucursales,perfil_id,empleado_id) VALUES(@n,@u,@p,@a,@s,@t,@perf,@emp)"
        Else
            ' password_hash is written only when a new password arrives. The login is cast to
            ' citext.
            sql = "UPDATE sis_usuarios SET nombre=@n,usuario=@u::citext,activo=@a,sucursal_id=@s,acceso_todas_sucursales=@t,perfil_id=@perf,empleado_id=@emp" &
                  If(Not String.IsNullOrWhiteSpace(dto.Password), ",password_hash=@p", "") & " WHERE id=@id"
        End If
        Dim newId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                ' @id and @p are always bound: the INSERT ignores @id, and an UPDATE without a new
                ' password ignores @p.
                cmd.Parameters.AddWithValue("@id", If(esNuevo, 0, dto.Id))
                cmd.Parameters.AddWithValue("@n", dto.Nombre)
                cmd.Parameters.AddWithValue("@u", dto.Usuario)
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(dto.Password))
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                ' A missing branch is stored as NULL.
                cmd.Parameters.AddWithValue("@s", If(dto.SucursalId, CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@t", dto.AccesoTodasSucursales)
                ' Both Nothing and 0 become NULL for profile and employee, e.g. PerfilId 0 stores
                ' NULL while 3 stores 3.
                cmd.Parameters.AddWithValue("@perf", If(If(dto.PerfilId, 0) <> 0, CType(dto.PerfilId, Object), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@emp", If(If(dto.EmpleadoId, 0) <> 0, CType(dto.EmpleadoId, Object), CType(DBNull.Value, Object)))
                cmd.ExecuteNonQuery()
                ' New rows take their id from CompatibilidadPg.LastInsertedId; edits keep dto.Id.
                ' The reflection that follows passes Nothing as hash when an edit brings no new
                ' password.
                newId = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), dto.Id)
            End Using
            ' Reflejo del usuario en la vista corporativa
            IdentidadesPos.ReflejarUsuario(cn, dto.Usuario, dto.Nombre, If(esNuevo OrElse Not String.IsNullOrWhiteSpace(dto.Password), PasswordPos.Hashear(dto.Password), Nothing))
            ' Roles por sucursal (pivote)
            For Each sr In If(dto.Sucursales, New List(Of SucursalRolDTO))
                ' Only the branches listed in dto.Sucursales are touched. Branches not in the list
                ' keep their rows, and a Nothing list leaves every branch row as it was.
                If sr.Asignada Then
                    ' The upsert on (usuario_id, sucursal_id) overwrites the three role flags of
                    ' an existing assignment.
                    Using delP As New NpgsqlCommand("INSERT INTO sis_usuario_sucursales(usuario_id,sucursal_id,es_cajero,es_supervisor_caja,es_gerente) VALUES(@u, @s, @c, @sup, @ger) ON CONFLICT (usuario_id,sucursal_id) DO UPDATE SET es_cajero=@c, es_supervisor_caja=@sup, es_gerente=@ger", cn)
                        delP.Parameters.AddWithValue("@u", newId) : delP.Parameters.AddWithValue("@s", sr.SucursalId) : delP.Parameters.AddWithValue("@c", sr.EsCajero) : delP.Parameters.AddWithValue("@sup", sr.EsSupervisorCaja) : delP.Parameters.AddWithValue("@ger", sr.EsGerente)
                        delP.ExecuteNonQuery()
                    End Using
                    ' A cashier repository is ensured only for branches where the user is a
                    ' cashier and the user is active, with Nothing as the second argument.
                    If sr.EsCajero AndAlso dto.Activo Then
                        TesoreriaPos.AsegurarRepositorioDeCajero(cn, Nothing, sr.SucursalId, newId)
                    End If
                Else
                    ' Unchecking a branch deletes its row, so its role flags are lost.
                    Using delP As New NpgsqlCommand("DELETE FROM sis_usuario_sucursales WHERE usuario_id=@u AND sucursal_id=@s", cn)
                        delP.Parameters.AddWithValue("@u", newId) : delP.Parameters.AddWithValue("@s", sr.SucursalId)
                        delP.ExecuteNonQuery()
                    End Using
                End If
            Next
            ' Acceso por almacén (pivote sis_usuario_almacenes)
            For Each a In If(dto.Almacenes, New List(Of AlmacenAccesoDTO))
                ' ON CONFLICT DO NOTHING lets an already-granted warehouse be checked again
                ' without error.
                If a.Asignada Then
                    Using cmd3 As New NpgsqlCommand("INSERT INTO sis_usuario_almacenes(usuario_id,almacen_id) VALUES(@u,@a) ON CONFLICT DO NOTHING", cn)
                        cmd3.Parameters.AddWithValue("@u", newId) : cmd3.Parameters.AddWithValue("@a", a.AlmacenId)
                        cmd3.ExecuteNonQuery()
                    End Using
                Else
                    ' If every warehouse ends up unchecked, the closing
                    ' AsignarAlmacenPredeterminado call gives the user a default warehouse again.
                    Using delP As New NpgsqlCommand("DELETE FROM sis_usuario_almacenes WHERE usuario_id=@u AND almacen_id=@a", cn)
                        delP.Parameters.AddWithValue("@u", newId) : delP.Parameters.AddWithValue("@a", a.AlmacenId)
                        delP.ExecuteNonQuery()
                    End Using
                End If
            Next
            ' Todo usuario tiene al menos un almacén: si no se marcó ninguno, se asigna el predeterminado.
            AsignarAlmacenPredeterminado(cn, New Integer?(newId))
        End Using
        Return newId
    End Function

End Module
