Imports Npgsql

Public Module NivelSistemaPos

    ''' <summary>
    ''' Formularios del sistema interno (infraestructura): token del API, conexion a
    ''' la BD, tablas compartidas del sistema, sitios a sincronizar, certificados de
    ''' sello, cliente de correo. Los avienta la migracion 20260504 a "CROSS JOIN
    ''' sis_perfiles" por ser "config/sis%".
    ''' En este rubro ES SUPERADMIN por designio: si un admin pudiera prender estos a
    ''' todos, cualquiera escalaria a conexion a BD, llaves y certificados.
    ''' </summary>
    Public ReadOnly PermisosSistemaInterno() As String = {
        "sisApiTokens", "bdConfig", "sisModulos",
        "sisSitiosSincronizacion", "sisSoporteRemoto", "sisSoporteVerClave",
        "whaConfig", "telConfig",
        "fisCertificadoSello",
        "sisCorreoSalida"
    }

    Private Function EsSuperadmin() As Boolean
        Return Sesion.EsSuperAdmin OrElse Sesion.EsAdministradorPerfil
    End Function

    Private Function PerfilEsAdmin(cn As NpgsqlConnection, perfilId As Integer) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COALESCE(es_administrador,false) FROM sis_perfiles WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", perfilId)
            Dim o = cmd.ExecuteScalar()
            ' A missing profile row or a NULL flag yields False.
            Return o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso CBool(o)
        End Using
    End Function

    Private Function UsuarioEsAdmin(cn As NpgsqlConnection, usuarioId As Integer) As Boolean
        ' User id 1 always counts as admin whatever its profile, so a non-admin can never edit it.
        If usuarioId = 1 Then Return True ' el superadmin siembra (id 1), no lo tumban
        Using cmd As New NpgsqlCommand("SELECT COALESCE(p.es_administrador,false) FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id=u.perfil_id WHERE u.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", usuarioId)
            Dim o = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso CBool(o)
        End Using
    End Function

    ''' <summary>
    ''' De la lista de permisos, cuales son del sistema interno Y VIENEN CONCEDIDOS
    ''' (Permiso=true). Conceder hace que hereden al rubro por el mecanismo normal;
    ''' el rubro ES superadmin por designio. Que el formulario exista ya lo
    ''' validan AsegurarPropioParaPerfil/AsegurarPropioParaPermisos — aqui solo se
    ''' lee; si por alguna razon no hubiera fila (formulario borrado), no es interno.
    ''' Comparacion case-insensitive por el mismo CITEXT.
    ''' </summary>
    Private Function InternosConcedidos(cn As NpgsqlConnection, permisos As IEnumerable(Of PermisoFormularioInfo)) As List(Of String)
        ' Only granted entries are checked, so revoking an internal permission is never blocked. A
        ' null list counts as empty.
        Dim ids() As Integer = If(permisos, Enumerable.Empty(Of PermisoFormularioInfo)()).
            Where(Function(p) p.Permiso).Select(Function(p) p.FormularioId).ToArray()
        Dim r As New List(Of String)
        If ids.Length = 0 Then Return r
        Using cmd As New NpgsqlCommand("SELECT nombre_formulario::text FROM sis_formularios " &
            "WHERE id = ANY(@ids) AND nombre_formulario = ANY(@n::citext[])", cn)
            cmd.Parameters.AddWithValue("@ids", ids)
            cmd.Parameters.AddWithValue("@n", PermisosSistemaInterno)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : r.Add(dr.GetString(0)) : End While
            End Using
        End Using
        Return r
    End Function

    ' Autorizar o NO GUARDAR: Nothing si se puede guardar; si no, el cartel que le hablara.

    Public Function MotivoParaNoGuardarPerfil(perfilId As Integer, esAdministrador As Boolean, permisos As IEnumerable(Of PermisoFormularioInfo)) As String
        ' Superadmin or admin-profile sessions skip every check, including edits to other admins.
        If EsSuperadmin() Then Return Nothing
        ' The requested flag alone blocks a non-superadmin, before any lookup.
        If esAdministrador Then Return "Solo un administrador del sistema puede marcar un perfil como administrador."
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            ' Ids of zero or less skip the stored-profile check; only the requested permissions
            ' are then checked.
            If perfilId > 0 AndAlso PerfilEsAdmin(cn, perfilId) Then _
                Return "Ese perfil es de administrador del sistema: solo otro administrador lo cambia."
            Dim inst = InternosConcedidos(cn, permisos)
            If inst.Count > 0 Then _
                Return "Estos permisos son del sistema interno y solo los reparte un administrador: " & String.Join(", ", inst) & "."
        End Using
        Return Nothing
    End Function

    Public Function MotivoParaNoGuardarPermisosUsuario(usuarioId As Integer, permisos As IEnumerable(Of PermisoFormularioInfo)) As String
        If EsSuperadmin() Then Return Nothing
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            ' There is no id guard here; id 1 returns before any query.
            If UsuarioEsAdmin(cn, usuarioId) Then _
                Return "Ese usuario es administrador del sistema: solo otro administrador cambia sus permisos."
            Dim inst = InternosConcedidos(cn, permisos)
            If inst.Count > 0 Then _
                Return "Estos permisos son del sistema interno y solo los reparte un administrador: " & String.Join(", ", inst) & "."
        End Using
        Return Nothing
    End Function

    Public Function MotivoParaNoGuardarUsuario(usuarioId As Integer, perfilId As Integer?) As String
        If EsSuperadmin() Then Return Nothing
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            If usuarioId > 0 AndAlso UsuarioEsAdmin(cn, usuarioId) Then _
                Return "Ese usuario es administrador del sistema: solo otro administrador lo cambia."
            ' A missing or non-positive profile id skips the check.
            If perfilId.HasValue AndAlso perfilId.Value > 0 AndAlso PerfilEsAdmin(cn, perfilId.Value) Then _
                Return "Solo un administrador del sistema puede dar el perfil de administrador."
        End Using
        Return Nothing
    End Function

End Module
