Imports System.Net
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Resuelve el contexto de sesión de cada petición a la API.
''' La sesión se obtiene, en este orden, de "Authorization: Bearer &lt;sesionId&gt;"
''' (buscada en <see cref="SesionStore"/>), de la llave del panel, del reenvío
''' del sitio público o de un token de integración. La sesión hallada se pone en
''' Sesion.Actual. Si no hay sesión y la ruta no es pública, se responde 401.
''' </summary>
Public Class SesionMiddleware

    Private ReadOnly _siguiente As RequestDelegate

    ''' <summary>
    ''' Endpoints que aceptan peticiones sin sesión (login, autorización de supervisor,
    ''' información del sistema, webhooks, reloj checador, etc.). Se compara con la ruta
    ''' exacta y método. La comparación es literal: no se usan wildcards. Si alguna vez
    ''' se ocupa uno, hay que agregarlo aquí explícito para mantener el principio de
    ''' mínima superficie pública.
    ''' </summary>
    Private Shared ReadOnly RutasPublicasExactas As New HashSet(Of String) From {
        "POST /api/sesion/login",
        "POST /api/sesion/autorizar-supervisor",
        "GET /api/sistema/about",
        "GET /api/sistema/salud",
        "GET /api/certificado/raiz",
        "GET /api/sistema/empresas",
        "GET /api/whatsapp/webhook",
        "POST /api/whatsapp/webhook",
        "GET /api/soporte/pantalla",
        "GET /iclock/cdata",
        "POST /iclock/cdata",
        "GET /iclock/getrequest",
        "POST /iclock/devicecmd"
    }

    ' Sincronización: estas rutas se aceptan sin sesión porque se llaman
    ' antes de hacer login.
    ''' <summary>
    ''' Patrones para rutas públicas con parámetros en el path.
    ''' </summary>
    Private Shared ReadOnly PatronesPublicos As New List(Of (String, Regex)) From {
        ("GET", New Regex("^/api/claves-autorizacion/validar/[^/]+$")),
        ("GET", New Regex("^/api/solicitudes-autorizacion/\d+/estado$")),
        ("POST", New Regex("^/api/solicitudes-autorizacion/\d+/consumir$")),
        ("POST", New Regex("^/api/sync/hola$")),
        ("POST", New Regex("^/api/sync/despertar$")),
        ("POST", New Regex("^/api/sync/subir$")),
        ("POST", New Regex("^/api/sync/subir-borrados$")),
        ("POST", New Regex("^/api/sync/subir-binarios$")),
        ("POST", New Regex("^/api/sync/bajar$")),
        ("POST", New Regex("^/api/sync/incorporar$")),
        ("POST", New Regex("^/api/sync/mis-pendientes$")),
        ("POST", New Regex("^/api/sync/confirmar-push$")),
        ("POST", New Regex("^/api/sync/solicitud-subir$")),
        ("POST", New Regex("^/api/sync/existen$")),
        ("POST", New Regex("^/api/sync/cuadre$")),
        ("POST", New Regex("^/api/sync/existencias-grupo$"))
    }

    ''' <summary>
    ''' Endpoints operativos que el servicio local se llama a sí mismo
    ''' (por loopback) para disparar tareas programadas desde fuera de una
    ''' request. Sólo se aceptan cuando la petición llega por loopback
    ''' (127.0.0.1 / ::1); una petición externa cae a 401 y no toca nada.
    ''' </summary>
    Private Shared ReadOnly RutasSoloLocales As New HashSet(Of String) From {
        "POST /api/admin/respaldo-nube/ejecutar-local"
    }

    Public Sub New(siguiente As RequestDelegate)
        _siguiente = siguiente
    End Sub

    ''' <summary>
    ''' Construye el contexto de sesión "de servicio" para peticiones que
    ''' viajan con el secreto de LlavePanel o con un token de integración.
    ''' Replica la parte no interactiva de la sesión de un usuario del panel:
    ''' esquema y empresa activa (los que manda el cliente) y permisos del
    ''' usuario ancla (id=1, el primer administrador).
    ''' Devuelve Nothing si el esquema no es de una empresa real, si la BD
    ''' no tiene al usuario ancla o si ocurre un error — en esos casos el panel
    ''' queda sin acceso.
    ''' </summary>
    Private Shared Function ContextoDelPanel(esquema As String, empresa As String) As ContextoSesion
        Try
            Dim ctx As New ContextoSesion

            ' Esquema activo: el del cliente, si la petición lo trae. Si no, se
            ' queda en el por defecto de la BD. Se valida que sea una empresa
            ' activa del catálogo.
            esquema = If(esquema, "").Trim()
            If esquema <> "" Then
                Using conCat = Conexion.ObtenerConexion()
                    conCat.Open()
                    Using cmd = New Npgsql.NpgsqlCommand("SELECT 1 FROM global.sis_instalacion_empresas WHERE esquema=@e AND activo", conCat)
                        cmd.Parameters.AddWithValue("@e", esquema)
                        If cmd.ExecuteScalar() Is Nothing Then Return Nothing
                    End Using
                End Using
                ctx.EsquemaEmpresa = esquema
            End If

            Sesion.Actual = ctx

            Using con = Conexion.ObtenerConexion()
                con.Open()
                ' Usuario ancla: el usuario con id=1. No se permite suplantarlo
                ' por un id arbitrario — el panel del servidor opera siempre como
                ' este usuario.
                Using cmd = New Npgsql.NpgsqlCommand("SELECT nombre, usuario FROM sis_usuarios WHERE id=1", con)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Return Nothing
                        ctx.UsuarioActualID = 1
                        ctx.NombreUsuarioActual = dr.GetString(0) & " (Panel)"
                        ctx.LoginActual = dr.GetString(1)
                    End Using
                End Using

                ctx.FormularioActual = "Panel del servidor"
                ctx.EsIntegracion = True

                Sesion.Actual = ctx
                Sesion.CargarPermisos(con)

                ' Empresa activa (la que trae X-TELTAREL-Empresa): si difiere de la
                ' actual, se cargan sus sucursales y sus almacenes (incluidos los
                ' almacenes sin sucursal).
                Dim empId As Integer
                If Integer.TryParse(empresa, empId) AndAlso empId > 0 AndAlso empId <> ctx.EmpresaActivaId Then
                    ctx.EmpresaActivaId = empId
                    ctx.SucursalesDeEmpresaActiva.Clear()
                    ctx.AlmacenesDeEmpresaActiva.Clear()
                    Using c2 = New Npgsql.NpgsqlCommand("SELECT id FROM sis_sucursales WHERE empresa_id=@e", con)
                        c2.Parameters.AddWithValue("@e", empId)
                        Using dr2 = c2.ExecuteReader()
                            While dr2.Read()
                                ctx.SucursalesDeEmpresaActiva.Add(dr2.GetInt32(0))
                            End While
                        End Using
                    End Using
                    Using c3 = New Npgsql.NpgsqlCommand(
                        "SELECT a.id FROM cat_almacenes a LEFT JOIN sis_sucursales s ON s.id=a.sucursal_id " &
                        "WHERE a.sucursal_id IS NULL OR s.empresa_id=@e", con)
                        c3.Parameters.AddWithValue("@e", empId)
                        Using dr3 = c3.ExecuteReader()
                            While dr3.Read()
                                ctx.AlmacenesDeEmpresaActiva.Add(dr3.GetInt32(0))
                            End While
                        End Using
                    End Using
                End If
            End Using

            Return ctx
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Construye el contexto de sesión para el reenvío de un usuario autenticado
    ''' del sitio público. La petición trae el <c>usuarioId</c> y, opcionalmente, el
    ''' login; aquí se replica la parte no interactiva de la sesión de ese usuario
    ''' — su identidad y sus permisos — leída de la BD del servidor.
    ''' Devuelve <c>Nothing</c> si el usuario no existe, no está activo o si ocurre un error.
    ''' </summary>
    Private Shared Function ContextoDeUsuarioReenviado(usuarioId As Integer, login As String) As ContextoSesion
        Try
            Dim ctx As New ContextoSesion

            ' La identidad se toma de la BD: el servidor es la fuente autoritativa.
            Sesion.Actual = ctx

            Using con = Conexion.ObtenerConexion()
                con.Open()
                Using cmd = New Npgsql.NpgsqlCommand(
                    "SELECT id, nombre, usuario FROM sis_usuarios WHERE activo AND (@l = '' AND id = @u OR @l <> '' AND lower(usuario::text) = lower(@l))
                      ORDER BY (id = @u) DESC LIMIT 1", con)
                    ' Si viene el login, el usuario se busca por él (sin distinguir
                    ' mayúsculas); si no, por id.
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@l", If(login, "").Trim())
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Return Nothing
                        ctx.UsuarioActualID = dr.GetInt32(0)
                        ctx.NombreUsuarioActual = dr.GetString(1)
                        ctx.LoginActual = dr.GetString(2)
                    End Using
                End Using

                ' Permisos del usuario real, leídos de la BD.
                Sesion.CargarPermisos(con)

                Return ctx
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Indica si una ruta+método están en la allow-list pública. Comparación
    ''' case-sensitive de path (HTTP path es case-sensitive; el método se compara
    ''' en mayúsculas que es como llegan).
    ''' </summary>
    Private Shared Function EsRutaPublica(context As HttpContext) As Boolean
        Dim metodo As String = context.Request.Method
        Dim ruta As String = context.Request.Path.Value

        ' Coincidencia exacta
        If RutasPublicasExactas.Contains(metodo & " " & ruta) Then Return True

        ' Rutas solo-locales: se aceptan sólo por loopback; si vienen por red,
        ' se tratan como cualquier otro 401.
        If RutasSoloLocales.Contains(metodo & " " & ruta) Then
            Dim ipRemota = context.Connection.RemoteIpAddress
            Return ipRemota IsNot Nothing AndAlso IPAddress.IsLoopback(ipRemota)
        End If

        ' Coincidencia con patrón (paths con parámetros)
        For Each p In PatronesPublicos
            If p.Item1 = metodo AndAlso p.Item2.IsMatch(ruta) Then Return True
        Next

        Return False
    End Function

    Public Async Function InvokeAsync(context As HttpContext) As Task

        Dim sesionHallada As Boolean = False

        ' 1) Sesión de usuario normal: autenticación por bearer.
        Dim authHeader As String = context.Request.Headers("Authorization").ToString()
        If Not String.IsNullOrEmpty(authHeader) AndAlso authHeader.StartsWith("Bearer ") Then
            Dim sesionId = authHeader.Substring("Bearer ".Length).Trim()
            Dim ctx = SesionStore.Resolver(sesionId)
            If ctx IsNot Nothing Then
                ctx.FormularioActual = context.Request.Headers("X-TELTAREL-Formulario").ToString()
                ctx.TerminalActual = context.Request.Headers("X-TELTAREL-Terminal").ToString().Trim()
                ctx.EquipoActual = context.Request.Headers("X-TELTAREL-Equipo").ToString().Trim()
                ctx.IpActual = If(context.Connection.RemoteIpAddress?.ToString(), "")
                Sesion.Actual = ctx
                sesionHallada = True
                TerminalesPos.Anotar(ctx.TerminalActual, ctx.EquipoActual, context.Request.Headers("X-TELTAREL-Version").ToString(), ctx.IpActual)
            End If
        End If

        ' 2) Sesión de servicio del panel del servidor.
        '    Se autentica con el secreto LlavePanel (cabecera X-TELTAREL-Panel) y
        '    SÓLO se acepta si la petición llega por loopback. El panel manda el
        '    esquema y la empresa; el servidor reconstruye la sesión con la BD local.
        '    Un secreto correcto pero desde fuera cae a 401.
        If Not sesionHallada Then
            Dim secretoPanel = context.Request.Headers("X-TELTAREL-Panel").ToString()
            Dim ipRemota = context.Connection.RemoteIpAddress
            If secretoPanel <> "" AndAlso ipRemota IsNot Nothing AndAlso IPAddress.IsLoopback(ipRemota) AndAlso LlavePanel.Coincide(secretoPanel) Then
                Dim ctx = ContextoDelPanel(context.Request.Headers("X-TELTAREL-Esquema").ToString(),
                                           context.Request.Headers("X-TELTAREL-Empresa").ToString())
                If ctx IsNot Nothing Then
                    Sesion.Actual = ctx
                    sesionHallada = True
                End If
            End If
        End If

        ' 3) Sesión de reenvío de sitio público: secreto X-TELTAREL-Reenvio (no LlavePanel)
        '    y SÓLO por loopback (una petición externa con el secreto cae a 401).
        '    El usuario actual lo fija la web.
        If Not sesionHallada Then
            Dim llaveReenv = context.Request.Headers("X-TELTAREL-Reenvio").ToString()
            Dim ipRemota = context.Connection.RemoteIpAddress
            If llaveReenv <> "" AndAlso ipRemota IsNot Nothing AndAlso IPAddress.IsLoopback(ipRemota) AndAlso ReenvioSitioPos.CoincideSecreto(llaveReenv) Then
                Dim usuarioId As Integer
                If Integer.TryParse(context.Request.Headers("X-TELTAREL-Reenvio-Usuario").ToString(), usuarioId) AndAlso usuarioId > 0 Then
                    ' El login viaja junto al id; si viene, el usuario se busca por él.
                    Dim ctx = ContextoDeUsuarioReenviado(usuarioId, Uri.UnescapeDataString(context.Request.Headers("X-TELTAREL-Reenvio-Login").ToString()))
                    If ctx IsNot Nothing Then
                        ctx.FormularioActual = context.Request.Headers("X-TELTAREL-Formulario").ToString()
                        ctx.IpActual = "central"
                        Sesion.Actual = ctx
                        sesionHallada = True
                    End If
                End If
            End If
        End If

        ' 4) Sesión por token de integración: la mandan los programas externos del
        '    cliente en la cabecera X-TELTAREL-Api-Token. El token se valida junto con
        '    la IP remota y se reconstruye una sesión de servicio como la del panel,
        '    marcada con la etiqueta y el id del token.
        If Not sesionHallada Then
            Dim token = context.Request.Headers("X-TELTAREL-Api-Token").ToString()
            Dim tk As ApiTokenServidor.TokenInfo = If(token = "", Nothing, ApiTokenServidor.Identificar(token, If(context.Connection.RemoteIpAddress?.ToString(), "")))
            If tk IsNot Nothing Then
                Dim ctx = ContextoDelPanel(context.Request.Headers("X-TELTAREL-Esquema").ToString(),
                                           context.Request.Headers("X-TELTAREL-Empresa").ToString())
                If ctx IsNot Nothing Then ctx.TokenServidor = tk.Etiqueta & " (" & tk.Id & ")"
                If ctx IsNot Nothing Then
                    Sesion.Actual = ctx
                    sesionHallada = True
                End If
            End If
        End If

        ' Marca de precios del momento, en toda petición con sesión válida: así la
        ' web o el cliente saben si su padrón de precios está desactualizado.
        ' Si esa lectura fallara, no se tumba la petición.
        If sesionHallada Then
            Try
                context.Response.Headers("X-TELTAREL-Precios-Gen") = GeneracionesCambios.PreciosAlMomento().ToString(Globalization.CultureInfo.InvariantCulture)
            Catch
            End Try
        End If

        If Not sesionHallada AndAlso Not EsRutaPublica(context) Then
            context.Response.StatusCode = 401
            Await context.Response.WriteAsync("Sesion invalida o ausente.")
            Return
        End If

        Await _siguiente(context)
    End Function

End Class
End Namespace
