Imports Npgsql

''' <summary>Validaciones de autorización por puesto y lista de usuarios.</summary>
Public Module UsuariosPos

    ''' <summary>True si existe al menos un usuario activo con el puesto indicado.</summary>
    ''' <param name="puesto">Etiqueta del puesto. Se busca ignorando mayúsculas y acentos.</param>
    Public Function ValidarPuesto(puesto As String) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT 1 FROM sis_usuarios where activo is true and puesto_id in (select id from cat_puestos where lower(unaccent(nombre)) = lower(unaccent(@p))) limit 1", cn)
                cmd.Parameters.AddWithValue("@p", puesto)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True si el usuario cumple alguno de los criterios de autorización solicitados: nombre de
    ''' usuario, nombre del puesto, puesto de la sesion o lista de permisos del usuario
    ''' (sis_usuarios_permisos). Match parcial e insensible a mayúsculas/acentos.
    ''' Sin criterios, deja pasar.
    ''' </summary>
    Public Function TienePermiso(usuarioId As Integer, usuario As String, puesto As String, permisos As String()) As Boolean
        Dim criterios As New List(Of String)
        If Not String.IsNullOrWhiteSpace(usuario) Then criterios.Add(usuario)
        If Not String.IsNullOrWhiteSpace(puesto) Then criterios.Add(puesto)
        If Not String.IsNullOrWhiteSpace(Sesion.Puesto) Then criterios.Add(Sesion.Puesto)
        If permisos IsNot Nothing Then criterios.AddRange(permisos.Where(Function(p) Not String.IsNullOrWhiteSpace(p)))
        If criterios.Count = 0 Then Return True

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion(),
              cmd As New NpgsqlCommand("SELECT 1 FROM sis_usuarios u LEFT JOIN cat_puestos p ON p.id = u.puesto_id" & vbLf &
                        " WHERE u.activo AND u.id = @id AND (" & vbLf &
                        " unaccent(lower(u.usuario::text)) LIKE '%' || unaccent(lower(@c)) || '%'" & vbLf &
                        " OR unaccent(lower(btrim(COALESCE(p.nombre,'') || ' ' || COALESCE(p.codigo,'')))) LIKE '%' || unaccent(lower(@c)) || '%'" & vbLf &
                        " OR EXISTS (SELECT 1 FROM sis_usuarios_permisos up WHERE up.usuario_id = u.id AND up.activo" & vbLf &
                        "       AND unaccent(lower(up.permiso::text)) LIKE '%' || unaccent(lower(@c)) || '%')) LIMIT 1", cn)
            cn.Open()
            cmd.Parameters.AddWithValue("@id", usuarioId)
            cmd.Parameters.Add("@c", NpgsqlTypes.NpgsqlDbType.Text)
            For Each criterio As String In criterios
                Dim item As String = criterio.Trim()
                cmd.Parameters("@c").Value = item
                If cmd.ExecuteScalar() IsNot Nothing Then Return True
            Next
            Return False
        End Using
    End Function

    ''' <summary>
    ''' True si el usuario tiene activo el permiso de la funcion de menu indicada (y la funcion
    ''' esta activa). Sin usuario o sin funcion, deja pasar.
    ''' </summary>
    Public Function TienePermisoModuloFuncion(usuarioId As Integer,
                                              funcionId As Integer) As Boolean
        If usuarioId <= 0 OrElse funcionId <= 0 Then Return True

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            Using cmd As New NpgsqlCommand(
            "SELECT 1
             FROM sis_usuarios_permisos p
             JOIN sis_funciones_menu f ON f.id = p.funcion_id
             WHERE p.usuario_id = @u
               AND p.activo
               AND f.activo
               AND (p.funcion_id = @f)
             LIMIT 1", cn)

                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@f", funcionId)

                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    Public Function ValidarPermiso(clave As String, usuarioId As Integer) As Boolean

        ' Sin clave no se restringe.
        If clave Is Nothing OrElse clave.Trim() = "" Then
            Return True
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()

            Using cmd As New NpgsqlCommand(
            "SELECT 1
             FROM sis_usuarios_permisos
             WHERE usuario_id = @u
             AND permiso = @l
             AND activo
             LIMIT 1", cn)

                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@l", clave)

                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using

    End Function

    ''' <summary>
    ''' True si el usuario cumple el permiso indicado en el esquema actual (instalación).
    ''' Busca en sis_usuarios_permisos, en sis_usuarios_permisos_clave (grupos 'sis_grupos_permisos')
    ''' o es super admin. No contempla sucursal.
    ''' </summary>
    Public Function ValidarPermisoEsquemaActual(usuarioId As Integer, permisoClave As String) As Boolean
        If usuarioId <= 0 OrElse String.IsNullOrWhiteSpace(permisoClave) Then Return False
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM sis_usuarios_permisos WHERE usuario_id = @u AND permiso::text = @l AND activo = true" & vbLf & " UNION ALL SELECT 1 FROM sis_usuarios_permisos_clave k JOIN " & ConfiguracionGlobal.EsquemaDeEmpresa & ".sis_usuarios_permisos p ON p.usuario_id = k.grupo_id AND p.activo = true JOIN " & ConfiguracionGlobal.EsquemaGlobal & ".sis_grupos_permisos gp ON gp.activo = true AND gp.permiso::text = p.permiso WHERE k.usuario_id = @u AND k.clave = @l AND k.activo = true" & vbLf & " UNION ALL SELECT 1 FROM sis_usuarios WHERE id = @u AND activo = true AND superadmin = true LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@l", permisoClave)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True si el usuario tiene el permiso en alguno de los grupos de sus sucursales (directo o
    ''' por clave de grupo), o es super admin.
    ''' </summary>
    Public Function ValidarPermisoMisSucursales(usuarioId As Integer, permisoClave As String) As Boolean
        If usuarioId <= 0 OrElse String.IsNullOrWhiteSpace(permisoClave) Then Return False

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                    "SELECT 1
                        FROM sis_usuarios_permisos_clave k
                        JOIN sis_usuarios_permisos p ON p.usuario_id = k.grupo_id AND p.activo = true
                        join sis_sucursales_grupos sg on sg.grupo_id = p.grupo_id and sg.activo
                        WHERE k.usuario_id = @u
                            AND k.clave = @l
                            AND k.activo = true

                        UNION

                        SELECT 1
                        FROM sis_usuarios_permisos p
                        JOIN sis_usuarios_permisos_clave k ON k.usuario_id = @u
                        JOIN sis_sucursales_grupos sg on sg.grupo_id = p.grupo_id and sg.activo
                        WHERE p.usuario_id = k.grupo_id 
                            AND p.activo = true
                            AND k.activo = true
                            AND p.permiso::text = @l

                        UNION

                        SELECT 1
                        FROM sis_usuarios_permisos p
                        JOIN sis_sucursales_grupos sg on sg.grupo_id = p.grupo_id and sg.activo
                        WHERE p.usuario_id = @u 
                            AND p.activo = true
                            AND p.permiso::text = @l

                        UNION

                        SELECT 1
                        FROM sis_usuarios
                        WHERE id = @u AND activo = true AND superadmin = true

                        limit 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@l", permisoClave)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lista de permisos del usuario: los directos del esquema actual unidos a los de sus grupos
    ''' (grupos 'sis_grupos_permisos' del esquema global) que no tenga ya directos.
    ''' </summary>
    Public Function PermisosDe(usuarioId As Integer) As String()
        Dim lista As New List(Of String)
        If usuarioId <= 0 Then Return lista.ToArray()

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' Permisos directos tomados del esquema actual.
            Using cmd As New NpgsqlCommand("SELECT p.permiso::text FROM sis_usuarios_permisos p WHERE p.usuario_id = @u AND p.activo", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read() : lista.Add(dr.GetString(0)) : End While
                End Using
            End Using

            ' Permisos desde grupos.
            Using cmd As New NpgsqlCommand(
                "SELECT gp.permiso::text FROM sis_usuarios_permisos up" & vbLf &
                " JOIN " & ConfiguracionGlobal.EsquemaGlobal & ".sis_grupos_permisos gp ON gp.grupo_id = up.grupo_id AND gp.activo" & vbLf &
                " LEFT JOIN sis_usuarios_permisos up2 ON up2.usuario_id = @u AND up2.permiso::text = gp.permiso AND up2.activo" & vbLf &
                " WHERE up.usuario_id = @u AND up.activo AND up2.id IS NULL", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr2 As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr2.Read() : lista.Add(dr2.GetString(0)) : End While
                End Using
            End Using
        End Using

        Return lista.ToArray()
    End Function

    ''' <summary>
    ''' Lista de permisos de la sesión (no consulta la BD).
    ''' </summary>
    Public Function PermisosSesion() As String()
        Return Sesion.ObtenerPermisos()

    End Function

    ''' <summary>True si la lista de permisos incluye al menos uno de los permisos indicados.</summary>
    Public Function TienePermisoEn(permisos As IEnumerable(Of String), ParamArray permisosRequeridos As String()) As Boolean
        If permisos Is Nothing OrElse permisosRequeridos Is Nothing OrElse permisosRequeridos.Length = 0 Then Return False
        Dim listaPermisos As HashSet(Of String) = New HashSet(Of String)(permisos, StringComparer.OrdinalIgnoreCase)

        For Each permiso As String In permisosRequeridos
            If Not String.IsNullOrWhiteSpace(permiso) AndAlso listaPermisos.Contains(permiso.Trim()) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>Etiqueta legible para una clave: la del catalogo de permisos, o la clave misma.</summary>
    Public Function EtiquetaPermiso(clave As String) As String
        If String.IsNullOrWhiteSpace(clave) Then Return String.Empty
        Dim m = CatalogoPermisos.PorClave(clave)
        Return If(m IsNot Nothing, m.Etiqueta, clave)
    End Function


End Module
