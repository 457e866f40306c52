Imports System.Threading
Imports Npgsql

''' <summary>
''' Fachada de sesion multithread. Cada servicio (hilo/tarea) tiene su propio
''' <see cref="ContextoSesion"/> via <see cref="AsyncLocal(Of T)"/>. El resto del
''' codigo (tools, modulos, API) NO cambia: sigue llamando
''' <c>Sesion.UsuarioActualID</c>, <c>Sesion.TienePermiso(...)</c>, etc. Internamente
''' se enruta al contexto del hilo en curso.
''' Para compatibilidad (POS, un proceso = un usuario) existe el switch
''' <see cref="UnaSesionPorProceso"/>: si se activa, un unico contexto global,
''' exactamente como el comportamiento previo.
''' </summary>
Public Module Sesion

    ' Contexto unico cuando UnaSesionPorProceso = True.
    Private _delProceso As ContextoSesion

    ' Switch: True = un contexto compartido por todo el proceso (modo legado / POS).
    '         False (default) = aislamiento por hilo/tarea (API multithread).
    Public Property UnaSesionPorProceso As Boolean = False

    ' Almacenamiento por asincronia: el contexto fluye por Task / async / await
    ' sin necesidad de tocar el codigo de aplicacion.
    Private ReadOnly _ctx As New AsyncLocal(Of ContextoSesion)()

    ' Contexto que usa el codigo: el global-unico o el del hilo/tarea actual.
    Public Property Actual As ContextoSesion
        Get
            If UnaSesionPorProceso Then
                ' In process mode a single context is shared by every thread and task.
                If _delProceso Is Nothing Then _delProceso = New ContextoSesion()
                Return _delProceso
            End If
            ' The lazily created context belongs to the current async flow only. One created
            ' inside a child task is not visible to the caller, so load the session before
            ' spawning work.
            If _ctx.Value Is Nothing Then _ctx.Value = New ContextoSesion()
            Return _ctx.Value
        End Get
        Set(value As ContextoSesion)
            If UnaSesionPorProceso Then
                _delProceso = value
            Else
                _ctx.Value = value
            End If
        End Set
    End Property

    ' --- Delegacion: identica a las propiedades globales anteriores -------------
    Public Property UsuarioActualID As Integer
        Get
            Return Actual.UsuarioActualID
        End Get
        Set(value As Integer)
            Actual.UsuarioActualID = value
        End Set
    End Property

    Public Property NombreUsuarioActual As String
        Get
            Return Actual.NombreUsuarioActual
        End Get
        Set(value As String)
            Actual.NombreUsuarioActual = value
        End Set
    End Property

    Public Property LoginActual As String
        Get
            Return Actual.LoginActual
        End Get
        Set(value As String)
            Actual.LoginActual = value
        End Set
    End Property

    Public Property FormularioActual As String
        Get
            Return Actual.FormularioActual
        End Get
        Set(value As String)
            Actual.FormularioActual = value
        End Set
    End Property

    Public ReadOnly Property TerminalActual As String
        Get
            ' Returns "" instead of Nothing so callers can concatenate without null checks.
            Return If(Actual.TerminalActual, "")
        End Get
    End Property

    Public ReadOnly Property EquipoActual As String
        Get
            Return If(Actual.EquipoActual, "")
        End Get
    End Property

    Public ReadOnly Property IpActual As String
        Get
            Return If(Actual.IpActual, "")
        End Get
    End Property

    Public ReadOnly Property Permisos As Dictionary(Of String, Boolean)
        Get
            ' This returns the live dictionary of the current context, so changes made through it
            ' alter the session.
            Return Actual.Permisos
        End Get
    End Property

    Public ReadOnly Property ModulosLicenciados As Dictionary(Of String, Boolean)
        Get
            Return Actual.ModulosLicenciados
        End Get
    End Property

    Public Property AccesoTodasSucursales As Boolean
        Get
            Return Actual.AccesoTodasSucursales
        End Get
        Set(value As Boolean)
            Actual.AccesoTodasSucursales = value
        End Set
    End Property

    Public ReadOnly Property SucursalesPermitidas As List(Of Integer)
        Get
            Return Actual.SucursalesPermitidas
        End Get
    End Property

    Public Property SucursalPrincipalID As Integer
        Get
            Return Actual.SucursalPrincipalID
        End Get
        Set(value As Integer)
            Actual.SucursalPrincipalID = value
        End Set
    End Property

    Public ReadOnly Property SucursalesDeEmpresaActiva As List(Of Integer)
        Get
            Return Actual.SucursalesDeEmpresaActiva
        End Get
    End Property

    Public ReadOnly Property AlmacenesDeEmpresaActiva As List(Of Integer)
        Get
            Return Actual.AlmacenesDeEmpresaActiva
        End Get
    End Property

    Public ReadOnly Property AlmacenesPermitidos As List(Of Integer)
        Get
            Return Actual.AlmacenesPermitidos
        End Get
    End Property

    Public Property PerfilId As Integer?
        Get
            Return Actual.PerfilId
        End Get
        Set(value As Integer?)
            Actual.PerfilId = value
        End Set
    End Property

    Public Property PantallaInicio As String
        Get
            Return Actual.PantallaInicio
        End Get
        Set(value As String)
            Actual.PantallaInicio = value
        End Set
    End Property

    Public Property EsAdministradorPerfil As Boolean
        Get
            Return Actual.EsAdministradorPerfil
        End Get
        Set(value As Boolean)
            Actual.EsAdministradorPerfil = value
        End Set
    End Property

    Public ReadOnly Property Puesto As String
        Get
            Return If(Actual.Puesto, "")
        End Get
    End Property

    Public Property EmpresaActivaId As Integer
        Get
            Return Actual.EmpresaActivaId
        End Get
        Set(value As Integer)
            Actual.EmpresaActivaId = value
        End Set
    End Property

    ''' <summary>
    ''' Cambia el esquema en el que el contexto actual va a resolver lecturas y
    ''' escrituras y la empresa activa, y opcionalmente el usuario que se usara
    ''' como default al emitir documentos.
    ''' Se trabaja sobre una copia del contexto para que la restauracion
    ''' posterior no pierda los datos originales.
    ''' </summary>
    Public Function ComoOtraEmpresa(esquema As String,
                                    empresaId As Integer,
                                    usuarioId As Integer) As IDisposable
        ' Reads the active slot (process-wide or per-task) directly, not through Actual. The copy
        ' lets the caller's original context come back untouched when the returned object is
        ' disposed. If no context existed yet, disposing sets the slot back to Nothing, and the
        ' next read of Actual creates a fresh empty context.
        Dim prev = If(UnaSesionPorProceso, _delProceso, _ctx.Value)
        Dim nuevo As ContextoSesion
        If prev IsNot Nothing Then
            nuevo = prev.Copia()
        Else
            nuevo = New ContextoSesion()
        End If
        nuevo.EsquemaEmpresa = esquema
        nuevo.EmpresaActivaId = empresaId
        ' A usuarioId of 0 or less keeps the user from the copied context.
        If usuarioId > 0 Then nuevo.UsuarioActualID = usuarioId
        Actual = nuevo
        ' Dispose it in the same async flow, normally with Using. An AsyncLocal value set inside
        ' an awaited child task does not flow back to the caller, so restoring it from another
        ' flow has no effect here.
        Return New RestaurarContexto(Sub() Actual = prev)
    End Function

    Private NotInheritable Class RestaurarContexto
        Implements IDisposable
        Private ReadOnly _accion As Action
        Private _hecho As Boolean
        Public Sub New(accion As Action)
            _accion = accion
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag makes a second Dispose a no-op. Without it, a repeated Dispose would undo
            ' any context set after the first restore.
            If Not _hecho Then
                _hecho = True
                _accion()
            End If
        End Sub
    End Class

    ' El esquema semantico de la sesion lo define el usuario logeado
    Public Property EsquemaDeLaSesion As String
        Get
            Return Actual.EsquemaEmpresa
        End Get
        Set(value As String)
            Actual.EsquemaEmpresa = value
        End Set
    End Property

    ' Pobla el contexto actual.
    Public Sub CargarPermisos(conn As NpgsqlConnection)
        Dim ctx = Actual
        ' Everything is cleared first because the same context may be reloaded. Without this,
        ' entries from a previous user or company would remain.
        ctx.Permisos.Clear()
        ctx.ModulosLicenciados.Clear()
        ctx.SucursalesPermitidas.Clear()
        ctx.AlmacenesPermitidos.Clear()
        ctx.SucursalesDeEmpresaActiva.Clear()
        ctx.AlmacenesDeEmpresaActiva.Clear()
        ctx.AccesoTodasSucursales = False
        ctx.SucursalPrincipalID = 0
        ctx.SucursalPrincipalNombre = ""
        ctx.EmpresaActivaNombre = ""
        ' Company 1 is the fallback when the user has no principal branch, the branch row is
        ' missing, its empresa_id is null, or the lookup fails.
        ctx.EmpresaActivaId = 1
        ' Defaults antes de leer
        ctx.PerfilId = Nothing
        ctx.PantallaInicio = "PRINCIPAL"
        ctx.EsAdministradorPerfil = False

        ' Techo legacy: licencia ENTERPRISE o lista de modulos SISTEMA
        Dim techo = LicenciaPos.ObtenerTecho(conn)

        ' Modulos licenciados globales
        Using cm As New NpgsqlCommand("SELECT codigo, activo, COALESCE(contratacion,'') FROM sis_modulos", conn)
            Using dr = cm.ExecuteReader()
                While dr.Read()
                    Dim codigo As String = dr.GetString(0)
                    Dim activo = Convert.ToBoolean(dr(1))
                    ' Modelo nuevo (campo contratacion):
                    '   INTERNO  -> el sistema siempre lo tiene
                    '   OPCIONAL -> la cia lo contrata (lista techo)
                    ' Modelo legado (contratacion vacio): comportamiento previo
                    '   (licencia ENTERPRISE o modulo en la lista MO_xxx)
                    Dim esInterno = String.Equals(dr.GetString(2), "INTERNO", StringComparison.OrdinalIgnoreCase)
                    ' A module is licensed only when its row is active and it is INTERNO, the
                    ' ceiling flag is set, or the code is in the ceiling list.
                    ctx.ModulosLicenciados(codigo) = activo AndAlso
                        (esInterno OrElse techo.Item1 OrElse techo.Item2.Contains(codigo))
                End While
            End Using
        End Using

        ' Consultamos el perfil del usuario para saber si se aplicara el modelo nuevo
        Dim usuarioPerfilId As Integer = 0
        ' If there is no user row, the principal branch is 0, there is no all-branch access and no
        ' profile. Only direct permissions can apply.
        Using cm As New NpgsqlCommand("SELECT COALESCE(sucursal_id,0), COALESCE(acceso_todas_sucursales,false), COALESCE(perfil_id,0) FROM sis_usuarios WHERE id=@id", conn)
            cm.Parameters.AddWithValue("@id", ctx.UsuarioActualID)
            Using dr = cm.ExecuteReader()
                If dr.Read() Then
                    ctx.SucursalPrincipalID = Convert.ToInt32(dr(0))
                    ctx.AccesoTodasSucursales = Convert.ToBoolean(dr(1))
                    usuarioPerfilId = Convert.ToInt32(dr(2))
                End If
            End Using
        End Using
        Using cm As New NpgsqlCommand("SELECT COALESCE(p.nombre,'') FROM sis_usuarios u JOIN cat_puestos p ON p.id = u.puesto_id WHERE u.id=@id", conn)
            cm.Parameters.AddWithValue("@id", ctx.UsuarioActualID)
            ctx.Puesto = Convert.ToString(cm.ExecuteScalar())
        End Using

        ' Si el usuario tiene perfil, el perfil define menus y permisos de accion.
        If usuarioPerfilId > 0 Then
            Using cm As New NpgsqlCommand("SELECT pantalla_inicio, es_administrador FROM sis_perfiles WHERE id=@id AND activo=true", conn)
                cm.Parameters.AddWithValue("@id", usuarioPerfilId)
                Using dr = cm.ExecuteReader()
                    ' If the profile is missing or inactive, PerfilId stays Nothing. Profile
                    ' permissions are then skipped, and PantallaInicio keeps "PRINCIPAL".
                    If dr.Read() Then
                        ctx.PerfilId = usuarioPerfilId
                        ctx.PantallaInicio = dr.GetString(0)
                        ctx.EsAdministradorPerfil = Convert.ToBoolean(dr(1))
                    End If
                End Using
            End Using
            If ctx.PerfilId.HasValue Then
                Using cm As New NpgsqlCommand("SELECT f.nombre_formulario, pp.puede_abrir FROM sis_perfil_permisos pp INNER JOIN sis_formularios f ON f.id=pp.formulario_id WHERE pp.perfil_id=@id", conn)
                    cm.Parameters.AddWithValue("@id", ctx.PerfilId.Value)
                    Using dr = cm.ExecuteReader()
                        While dr.Read()
                            ctx.Permisos(dr.GetString(0)) = Convert.ToBoolean(dr(1))
                        End While
                    End Using
                End Using
            End If
        End If

        ' Empresa activa (consolidacion) a partir de la sucursal principal
        If ctx.SucursalPrincipalID > 0 Then
            Try
                Using cm As New NpgsqlCommand("SELECT s.empresa_id, COALESCE(s.nombre,''), COALESCE(e.nombre,'') FROM sis_sucursales s LEFT JOIN tes_empresas e ON e.id=s.empresa_id WHERE s.id=@id", conn)
                    cm.Parameters.AddWithValue("@id", ctx.SucursalPrincipalID)
                    Using dr = cm.ExecuteReader()
                        If dr.Read() Then
                            ' A branch with a null empresa_id keeps company 1 but still sets both
                            ' names.
                            If Not dr.IsDBNull(0) Then ctx.EmpresaActivaId = Convert.ToInt32(dr(0))
                            ctx.SucursalPrincipalNombre = dr.GetString(1)
                            ctx.EmpresaActivaNombre = dr.GetString(2)
                        End If
                    End Using
                End Using
            Catch
            End Try
        End If
        ' Si el usuario no tiene sucursal principal, resolver desde la empresa activa
        If String.IsNullOrEmpty(ctx.EmpresaActivaNombre) Then
            Try
                Using cm As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM tes_empresas WHERE id=@id", conn)
                    cm.Parameters.AddWithValue("@id", ctx.EmpresaActivaId)
                    Dim r = cm.ExecuteScalar()
                    If r IsNot Nothing AndAlso Not IsDBNull(r) Then ctx.EmpresaActivaNombre = r.ToString()
                End Using
            Catch
            End Try
        End If
        ' Instalacion: a que BD y esquema se conecta la sesion. El usuario puede
        ' validar en un esquema y escribir documentos comerciales en otro
        ' (ComoOtraEmpresa), pero la instalacion vive aqui.
        ctx.InstalacionBaseDatos = If(Conexion.BaseDatos, "")
        ' The context schema wins when it is set; otherwise the connection's schema is used, and
        ' "" when both are empty.
        ctx.InstalacionEsquema = If(Not String.IsNullOrWhiteSpace(ctx.EsquemaEmpresa), ctx.EsquemaEmpresa, If(Conexion.EsquemaEmpresa, ""))

        ' Sucursales de la empresa activa y almacenes pertenecientes
        Try
            ' The branch and warehouse lists below filter on EmpresaActivaId. They must run after
            ' the company is resolved from the principal branch, or they would use the default of
            ' 1.
            Using cm As New NpgsqlCommand("SELECT id FROM sis_sucursales WHERE empresa_id=@emp", conn)
                cm.Parameters.AddWithValue("@emp", ctx.EmpresaActivaId)
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        ctx.SucursalesDeEmpresaActiva.Add(Convert.ToInt32(dr(0)))
                    End While
                End Using
            End Using
        Catch
        End Try
        Try
            ' Warehouses with no branch count as belonging to every company.
            Using cm As New NpgsqlCommand("SELECT a.id FROM cat_almacenes a LEFT JOIN sis_sucursales s ON s.id=a.sucursal_id WHERE a.sucursal_id IS NULL OR s.empresa_id=@emp", conn)
                cm.Parameters.AddWithValue("@emp", ctx.EmpresaActivaId)
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        ctx.AlmacenesDeEmpresaActiva.Add(Convert.ToInt32(dr(0)))
                    End While
                End Using
            End Using
        Catch
        End Try

        ' Permisos directos del usuario (sobrescriben los del perfil)
        Using cm As New NpgsqlCommand("SELECT f.nombre_formulario, COALESCE(p.puede_abrir,false) FROM sis_permisos p INNER JOIN sis_formularios f ON f.id=p.formulario_id WHERE p.usuario_id=@id", conn)
            cm.Parameters.AddWithValue("@id", ctx.UsuarioActualID)
            Using dr = cm.ExecuteReader()
                While dr.Read()
                    ctx.Permisos(dr.GetString(0)) = Convert.ToBoolean(dr(1))
                End While
            End Using
        End Using

        ' Sucursales permitidas del usuario (filtradas por la empresa activa)
        Using cm As New NpgsqlCommand("SELECT us.sucursal_id FROM sis_usuario_sucursales us INNER JOIN sis_sucursales s ON s.id=us.sucursal_id WHERE us.usuario_id=@id AND s.empresa_id=@emp", conn)
            cm.Parameters.AddWithValue("@id", ctx.UsuarioActualID)
            cm.Parameters.AddWithValue("@emp", ctx.EmpresaActivaId)
            Using dr = cm.ExecuteReader()
                While dr.Read()
                    ctx.SucursalesPermitidas.Add(Convert.ToInt32(dr(0)))
                End While
            End Using
        End Using
        ' La sucursal principal del usuario siempre queda entre las permitidas
        If ctx.SucursalPrincipalID > 0 AndAlso Not ctx.SucursalesPermitidas.Contains(ctx.SucursalPrincipalID) Then
            ctx.SucursalesPermitidas.Add(ctx.SucursalPrincipalID)
        End If

        ' Sin la licencia Camaras, el menu no exhibe videos en POS ni Grabadores
        If Not ctx.ModulosLicenciados.ContainsKey("CAMARAS") OrElse Not ctx.ModulosLicenciados("CAMARAS") Then
            ctx.Permisos.Remove("sisVideoGrabadores")
            ctx.Permisos.Remove("posVerVideoTicket")
        End If


        ' Almacenes fisicos permitidos del usuario, filtrados por la empresa activa
        Try
            Using cm As New NpgsqlCommand("SELECT ua.almacen_id FROM sis_usuario_almacenes ua LEFT JOIN cat_almacenes a ON a.id=ua.almacen_id LEFT JOIN sis_sucursales s ON s.id=a.sucursal_id WHERE ua.usuario_id=@id AND (a.sucursal_id IS NULL OR s.empresa_id=@emp)", conn)
                cm.Parameters.AddWithValue("@id", ctx.UsuarioActualID)
                cm.Parameters.AddWithValue("@emp", ctx.EmpresaActivaId)
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        ctx.AlmacenesPermitidos.Add(Convert.ToInt32(dr(0)))
                    End While
                End Using
            End Using
        Catch
            ' Tabla aun no creada (pre-migracion multiempresa): sin restricciones
        End Try
    End Sub

    ' True cuando el usuario actual es de integracion
    Public ReadOnly Property EsIntegracion As Boolean
        Get
            Return Actual.EsIntegracion
        End Get
    End Property

    ' Administrador del sistema: el usuario principal
    Public ReadOnly Property EsSuperAdmin As Boolean
        Get
            ' Only TienePermiso treats user 1 as unrestricted. The branch, warehouse and company
            ' filters check EsAdministradorPerfil only.
            Return Actual.UsuarioActualID = 1
        End Get
    End Property

    ''' <summary>Lista de permisos de la sesion: los formularios que puede abrir (no consulta la BD).</summary>
    Public Function ObtenerPermisos() As String()
        Return Permisos.Where(Function(p) p.Value).Select(Function(p) p.Key).ToArray()
    End Function

    ' Los administradores tienen todos los permisos; los demas segun la tabla cargada
    Public Function TienePermiso(nombreFormulario As String) As Boolean
        If EsAdministradorPerfil OrElse EsSuperAdmin Then Return True
        ' A form with no loaded entry counts as denied.
        Return Permisos.ContainsKey(nombreFormulario) AndAlso Permisos(nombreFormulario)
    End Function

    ' Consulta en BD el permiso de un usuario cualquiera sobre un formulario
    Public Function UsuarioTienePermiso(conn As NpgsqlConnection, usuarioId As Integer,
                                        nombreFormulario As String) As Boolean
        Dim usuPerfilId As Integer = 0
        Using cm As New NpgsqlCommand(
            "SELECT COALESCE(p.id,0), COALESCE(p.es_administrador,false) FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id = u.perfil_id AND p.activo = true WHERE u.id = @id AND u.activo = true", conn)
            cm.Parameters.AddWithValue("@id", usuarioId)
            Using dr = cm.ExecuteReader()
                ' This returns before the user-1 check, so an inactive user 1 is also denied.
                If Not dr.Read() Then Return False ' usuario inactivo o inexistente se niega todo
                ' The profile join requires activo, so an inactive profile counts as no profile.
                ' It is neither admin nor a source of permissions.
                If usuarioId = 1 OrElse Convert.ToBoolean(dr(1)) Then Return True ' perfil admin
                usuPerfilId = Convert.ToInt32(dr(0))
            End Using
        End Using
        ' Modelo nuevo: si tiene perfil su tabla define el acceso; el permiso
        ' directo del usuario, si existe, lo sobrescribe.
        Dim puedeFormulario As Boolean = False
        If usuPerfilId > 0 Then
            Using cm As New NpgsqlCommand(
                "SELECT pp.puede_abrir FROM sis_perfil_permisos pp INNER JOIN sis_formularios f ON f.id = pp.formulario_id WHERE pp.perfil_id = @perfil AND f.nombre_formulario = @form::citext", conn)
                cm.Parameters.AddWithValue("@perfil", usuPerfilId)
                cm.Parameters.AddWithValue("@form", nombreFormulario)
                Dim r = cm.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then puedeFormulario = Convert.ToBoolean(r)
            End Using
        End If

        Using cm As New NpgsqlCommand("SELECT COALESCE(p.puede_abrir,false) FROM sis_permisos p INNER JOIN sis_formularios f ON f.id = p.formulario_id WHERE p.usuario_id = @id AND f.nombre_formulario = @form::citext", conn)
            cm.Parameters.AddWithValue("@id", usuarioId)
            cm.Parameters.AddWithValue("@form", nombreFormulario)
            Dim r = cm.ExecuteScalar()
            ' A direct user row overrides the profile result. With neither row, the answer is
            ' False. The citext cast makes the form-name match case-insensitive.
            If r IsNot Nothing AndAlso Not IsDBNull(r) Then puedeFormulario = Convert.ToBoolean(r)
        End Using
        Return puedeFormulario
    End Function

    ' El modulo SISTEMA siempre esta licenciado; los demas segun la tabla cargada
    Public Function ModuloLicenciado(codigoModulo As String) As Boolean
        ' SISTEMA is always licensed, even if its table row is inactive or absent.
        If String.Equals(codigoModulo, "SISTEMA", StringComparison.OrdinalIgnoreCase) Then Return True
        Return ModulosLicenciados.ContainsKey(codigoModulo) AndAlso ModulosLicenciados(codigoModulo)
    End Function

    ' El administrador de perfil ve todas las sucursales, los demas solo las que tenga permiso
    Public Function PuedeVerSucursal(idSucursal As Object) As Boolean
        ' The admin check comes before the null check, so admins get True even for a null id.
        If EsAdministradorPerfil Then Return True
        If idSucursal Is Nothing OrElse IsDBNull(idSucursal) Then Return False
        Dim id As Integer
        ' The id is parsed from its text. For example, 12 or "12" passes, while "12.5" or "abc"
        ' returns False.
        If Not Integer.TryParse(idSucursal.ToString(), id) Then Return False
        ' All-branch access is still bounded to the active company's branches, not every branch.
        If AccesoTodasSucursales Then Return SucursalesDeEmpresaActiva.Contains(id)
        Return SucursalesPermitidas.Contains(id)
    End Function

    ' El administrador de perfil ve todos los almacenes, los demas solo los que tenga permiso
    Public Function PuedeVerAlmacen(idAlmacen As Object) As Boolean
        If EsAdministradorPerfil Then Return True
        If idAlmacen Is Nothing OrElse IsDBNull(idAlmacen) Then Return False
        Dim id As Integer
        If Not Integer.TryParse(idAlmacen.ToString(), id) Then Return False
        ' All-branch access is still bounded to the active company's warehouses.
        If AccesoTodasSucursales Then Return AlmacenesDeEmpresaActiva.Contains(id)
        Return AlmacenesPermitidos.Contains(id)
    End Function

    ' Si el usuario tiene permiso sobre el almacen (administrador, AccesoTodasSucursales o almacen permitido)
    Public Function UsuarioTieneAccesoAlmacen(usuarioId As Integer, almacenId As Integer) As Boolean
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Unlike PuedeVerAlmacen, this has no company bound. acceso_todas_sucursales grants
            ' every warehouse. It opens its own connection instead of using the session context.
            Using cm As New NpgsqlCommand("SELECT u.acceso_todas_sucursales, COALESCE(p.es_administrador,false) FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id=u.perfil_id AND p.activo=true WHERE u.id=@u", conn)
                cm.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cm.ExecuteReader()
                    If dr.Read() Then
                        If Convert.ToBoolean(dr(1)) Then Return True
                        ' If the user row is missing, it falls through to the explicit assignment
                        ' count.
                        If Not dr.IsDBNull(0) AndAlso Convert.ToBoolean(dr(0)) Then Return True
                    End If
                End Using
            End Using
            Using cm As New NpgsqlCommand("SELECT COUNT(*) FROM sis_usuario_almacenes WHERE usuario_id=@u AND almacen_id=@a", conn)
                cm.Parameters.AddWithValue("@u", usuarioId)
                cm.Parameters.AddWithValue("@a", almacenId)
                Return Convert.ToInt32(cm.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ' Se filtra un dt y se obtienen los almacenes permitidos
    Public Function FiltrarAlmacenesPermitidos(dt As DataTable, Optional columnaId As String = "id") As DataTable
        ' Admins get the same DataTable instance back, while others get a filtered copy with the
        ' same schema. Changes to the result affect the source only for admins.
        If EsAdministradorPerfil Then Return dt
        Dim resultado = dt.Clone()
        For Each fila As DataRow In dt.Rows
            If PuedeVerAlmacen(fila(columnaId)) Then resultado.ImportRow(fila)
        Next
        Return resultado
    End Function

    ' Se filtra un dt y se obtienen las sucursales permitidas
    Public Function FiltrarSucursalesPermitidas(dt As DataTable, Optional columnaId As String = "id") As DataTable
        If EsAdministradorPerfil Then Return dt
        Dim resultado = dt.Clone()
        For Each fila As DataRow In dt.Rows
            If PuedeVerSucursal(fila(columnaId)) Then resultado.ImportRow(fila)
        Next
        Return resultado
    End Function

    ' Fragmento WHERE con los almacenes permitidos
    Public Function FragmentoFiltroAlmacenes(ParamArray columnas As String()) As String
        If EsAdministradorPerfil Then Return ""
        Dim origen = If(AccesoTodasSucursales, AlmacenesDeEmpresaActiva, AlmacenesPermitidos)
        ' An empty list yields an always-false condition, so the query returns no rows rather than
        ' being unfiltered.
        If origen.Count = 0 Then Return " AND 1=0"
        Dim filtro = String.Join(",", origen)
        Dim condiciones As New List(Of String)
        For Each c In columnas
            ' Callers must pass at least one column. Ids {3,7} with columns a.almacen_id and
            ' d.almacen_id give " AND (a.almacen_id IN (3,7) OR d.almacen_id IN (3,7))".
            condiciones.Add(c & " IN (" & filtro & ")")
        Next
        Return " AND (" & String.Join(" OR ", condiciones) & ")"
    End Function

    ' Fragmento WHERE con las sucursales permitidas
    Public Function FragmentoFiltroSucursales(ParamArray columnas As String()) As String
        If EsAdministradorPerfil Then Return ""
        Dim origen = If(AccesoTodasSucursales, SucursalesDeEmpresaActiva, SucursalesPermitidas)
        ' An empty list yields an always-false condition, so the query returns no rows rather than
        ' being unfiltered.
        If origen.Count = 0 Then Return " AND 1=0"
        Dim filtro = String.Join(",", origen)
        Dim condiciones As New List(Of String)
        For Each c In columnas
            ' Callers must pass at least one column. Each column is matched against the same id
            ' list and the conditions are joined with OR.
            condiciones.Add(c & " IN (" & filtro & ")")
        Next
        Return " AND (" & String.Join(" OR ", condiciones) & ")"
    End Function

    ' Filtro por empresa activa: si tiene EsAdministradorPerfil ve todas las empresas, los demas solo la activa
    Public Function PuedeVerEmpresa(idEmpresa As Object) As Boolean
        If EsAdministradorPerfil Then Return True
        If idEmpresa Is Nothing OrElse IsDBNull(idEmpresa) Then Return False
        Dim id As Integer
        If Not Integer.TryParse(idEmpresa.ToString(), id) Then Return False
        ' Non-admins see only the active company. A null or non-numeric id returns False.
        Return id = EmpresaActivaId
    End Function

    ' Fragmentos where para ensamble de consultas
    Public Function FragmentoFiltroEmpresa(columnaEmpresa As String, Optional permitirNulo As Boolean = False) As String
        If EsAdministradorPerfil Then Return ""
        If permitirNulo Then
            ' With column c.empresa_id and active company 2, this gives " AND (c.empresa_id IS
            ' NULL OR c.empresa_id=2)".
            Return " AND (" & columnaEmpresa & " IS NULL OR " & columnaEmpresa & "=" & EmpresaActivaId & ")"
        End If
        Return " AND " & columnaEmpresa & "=" & EmpresaActivaId
    End Function
End Module
