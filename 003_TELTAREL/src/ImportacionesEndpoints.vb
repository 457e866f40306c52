Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports System.Text.Json

Namespace TELTAREL
Public Module ImportacionesEndpoints

    ''' <summary>
    ''' Every import endpoint refuses with this same 403 JSON body, so the client can handle any of
    ''' them in one place.
    ''' </summary>
    Private Function SinPermisoImportaciones() As IResult
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para usar las herramientas de importacion."}, statusCode:=403)
    End Function

    ' ─── Permisos de importación: todo va bajo el permiso padre `impAccess`
    ' (Importaciones Access). El checador antiguo
    ' (ZK) y el asistente SQL sueltan conexiones que son contexto de despliegue,
    ' NO permisos adicionales: el guard valida el permiso padre y todo lo demás
    ' es UX de fondo. `impAsistenteAccess` se conserva solo por compatibilidad
    ' con sesiones que ya lo traigan en la BD.
    Private Function TienePermisoAccess() As Boolean
        ' Either permission passes, so sessions that only carry the older impAsistenteAccess keep
        ' working.
        Return Sesion.TienePermiso("impAccess") OrElse Sesion.TienePermiso("impAsistenteAccess")
    End Function

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/importaciones/pgadmin/conexion/{codigo}",
            Function(codigo As String) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerConexionImportacion(codigo))
            End Function)

        app.MapPost("/api/importaciones/pgadmin/conexion/guardar",
            Function(dto As ImportacionesServerPos.ConexionImportacionDTO) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                ImportacionesServerPos.GuardarConexion(dto)
                Return Results.Ok()
            End Function)

        app.MapPost("/api/importaciones/pgadmin/probar-conexion",
            Function(dto As ImportacionesServerPos.ConexionImportacionDTO) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ProbarConexionPostgres(dto))
            End Function)

        app.MapGet("/api/importaciones/pgadmin/rutinas",
            Function() As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerRutinasRpPgAdmin())
            End Function)

        ' Recibe la lista de rutinas (cliente), corre cada conteo contra la BD
        ' origen y devuelve SOLO la lista enriquecida. No lee nada del destino
        ' (el preview por rutina lo hace rutinas-aplicadas). Tolera SQL viejo.
        app.MapPost("/api/importaciones/pgadmin/actualizar-conteos",
            Function(cuerpo As JsonElement) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                ' Binding the body as JsonElement keeps it untyped until the permission check has
                ' passed. If reading it as the routine list gives Nothing, the request gets 400.
                Dim rutinas = CuerpoDespuesDelPermiso.Leer(Of List(Of ImportacionesServerPos.RutinaImportacionDTO))(cuerpo)
                If rutinas Is Nothing Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Se esperaba la lista de rutinas."})
                End If
                ImportacionesServerPos.ActualizarConteosOrigenPgAdmin(rutinas)
                ' The list sent back is the same one received. The counts appear in the response
                ' only because ActualizarConteosOrigenPgAdmin writes them into these objects.
                Return Results.Ok(rutinas)
            End Function)

        ' Preview bajo demanda de UNA rutina pgadmin: duplica el preview de Access
        ' → devuelve el SELECT del Origen y el estado ACTUAL de las filas del
        ' archivo en el Destino (la verdad, no el registro de ejecuciones). La
        ' pantalla lo carga por AJAX con el spinner maestro al desplegar la fila.
        app.MapGet("/api/importaciones/pgadmin/preview-completo/{codigo}",
            Function(codigo As String, empresaId As Integer) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Dim pares = ImportacionesServerPos.ObtenerPreviewCompletoPgAdmin(codigo, empresaId)
                ' Item1 is the Origen SELECT and Item2 is the current Destino rows. Both are
                ' converted to JSON separately.
                Return Results.Ok(New PreviewCompletoPgAdminResponseDTO With {
                    .Origen = DataTableJson.AJson(pares.Item1),
                    .Destino = DataTableJson.AJson(pares.Item2)})
            End Function)

        app.MapGet("/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}",
            Function(empresaId As Integer) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerRutinasPgAdminAplicadas(empresaId))
            End Function)

        ' Si la rutina a ejecutar tiene dependencias (FROMs a `wrp_*` por JOIN)
        ' que aún NO se han corrido con éxito, regresa la lista en orden: el
        ' cliente debe correrlas primero (en orden) antes de aplicar la consulta.
        ' Vacío → no hay dependencias faltantes, se puede aplicar normal.
        app.MapGet("/api/importaciones/pgadmin/dependencias-faltantes/{codigo}",
            Function(codigo As String, empresaId As Integer) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                ' Missing dependencies are measured against the routines already applied for this
                ' company, so the same codigo can give different lists for different empresaId
                ' values.
                Dim ya = ImportacionesServerPos.ObtenerRutinasPgAdminAplicadas(empresaId)
                Return Results.Ok(ImportacionesServerPos.ObtenerDependenciasFaltantesPgAdmin(codigo, ya))
            End Function)

        app.MapPost("/api/importaciones/pgadmin/ejecutar-rutina",
            Function(req As EjecutarRutinaPgAdminRequestDTO) As IResult
                If Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                ' The Desde/Hasta range goes to EjecutarRutina unchanged, with no validation at
                ' this layer.
                Return Results.Ok(ImportacionesServerPos.EjecutarRutina(req.Codigo, req.EmpresaId, req.Desde, req.Hasta))
            End Function)

        app.MapPost("/api/importaciones/access/aplicar-sql",
            Function(req As AplicarSqlImportacionRequestDTO) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.AplicarSqlImportacion(req.SqlTexto, req.ProcesoLog, req.Codigo, req.EmpresaId))
            End Function)

        ' Importaciones Access aplicadas por empresa (markers 'Importaciones Access')
        app.MapGet("/api/importaciones/access/rutinas-aplicadas/{empresaId}",
            Function(empresaId As Integer) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerRutinasAccessAplicadas(empresaId))
            End Function)

        app.MapPost("/api/importaciones/access/procesar-saldos-iniciales",
            Function(empresaId As Integer?) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                If Not empresaId.HasValue Then _
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta empresaId."})
                Return Results.Ok(ImportacionesServerPos.ProcesarSaldosInicialesAbaAccess(empresaId.Value))
            End Function)

        ' Bitácora de importaciones: registra la ejecución de imp*/cr* con el
        ' XML de permisos vivo, el acta de arranque de ese momento y el historial
        ' de versiones de la app activas. Sirve para reconstruir las etapas de
        ' implementación.
        app.MapPost("/api/importaciones/ejecucion",
            Function(req As ActaArranquePos.RegistrarEjecucionImportacionDTO) As IResult
                ' El aplicador flashea la base al implementador… y, para recuperar
                ' una base solo se le puede aplicar un xml con cdp.xml (que conoce
                ' todas las rutinas), el propio usuario admin. → Administrador de
                ' perfil también puede registrar la ejecución.
                If Not TienePermisoAccess() AndAlso Not Sesion.EsAdministradorPerfil Then Return SinPermisoImportaciones()
                ' Errors from RegistrarEjecucion come back as 400 with the exception message and
                ' are not rethrown.
                Try
                    Return Results.Ok(New With {.Id = ActaArranquePos.RegistrarEjecucion(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Acta de arranque por empresa — insumo para el reporte de caja negra.
        ' Es solo una lectura (muestra lo sembrado de la empresa), la ve la
        ' gente de implementación al importar/implementar — o el administrador
        ' de perfil, que en una base recuperada ya no tiene el permiso padre.
        app.MapGet("/api/implementacion/acta-arranque",
            Function(empresaId As Integer) As IResult
                ' Same relaxed check as ejecucion. This only reads and renders HTML, so the
                ' profile administrator can view it on a recovered database.
                If Not TienePermisoAccess() AndAlso Not Sesion.EsAdministradorPerfil Then Return SinPermisoImportaciones()
                Try
                    Return Results.Content(ActaArranquePos.GenerarHtml(empresaId), "text/html; charset=utf-8")
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Crear una empresa nueva desde la pantalla, sin deploy ni reinicio.
        ' Crear una empresa (esquema + catálogos base vía --preparar-base, que
        ' no pisa y también sirve para preparar una existente). Solo el SuperAdmin.
        ' Root-safe: NO reinicia el servicio (systemctl restart truena el ciclo de
        ' vida → el navegador no recupera la respuesta).
        ' Se lanza el importador por proceso para que escriba
        ' al esquema y la empresa aparece sola en el selector de /api/sistema/empresas
        ' (catálogo que rearma el timer, ~1 min).
        app.MapPost("/api/implementacion/crear-empresa",
            Function(req As CrearEmpresaRequestDTO) As IResult
                ' Only the SuperAdmin passes. impAccess and the profile administrator are not
                ' enough here, unlike the other import endpoints.
                If Not Sesion.EsSuperAdmin Then _
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Solo el superadministrador puede crear empresas."}, statusCode:=403)
                Try
                    ' A null Esquema becomes "", which fails the regex below and returns 400
                    ' instead of throwing.
                    Dim esquema As String = (If(req.Esquema, "")).Trim().ToLowerInvariant()
                    ' Mismas reglas que el guard del modal: minúsculas sin espacios/acentos.
                    If Not System.Text.RegularExpressions.Regex.IsMatch(esquema, "^[a-z_][a-z0-9_]{0,62}$") Then _
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El esquema se nombra en minusculas, sin espacios ni acentos (ej. empresa_demo)."})
                    ' Checked with IsNullOrWhiteSpace, so the Trim() calls below never see
                    ' Nothing.
                    If String.IsNullOrWhiteSpace(req.RazonSocial) Then _
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la razon social de la empresa."})
                    ' Guard backend: el importador solo crea una empresa NUEVA (no
                    ' une una existente a través de este flujo). Una crear sin esquema
                    ' nuevo sería un swap de codigoBd que el servicio NO recarga; ese
                    ' caso futuro se implementaría con recargar solo la conexión, no
                    ' con un restart.
                    If SistemaBootstrap.ExisteEsquema(esquema) Then _
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El esquema '" & esquema & "' ya existe en esta base."})

                    ' Siembra los catálogos base sin importar nada: el proceso corre
                    ' la misma rutina que el flag CRBS01 y sale. No reinicia.
                    Dim ejecutable As String
                    Using actual As Process = Process.GetCurrentProcess()
                        ejecutable = actual.MainModule.FileName
                    End Using
                    ' The child is a fresh run of this same executable, started from the app's
                    ' base directory so it sees the same files as the service. The schema is
                    ' created by that child, not by this request.
                    Dim psi As New ProcessStartInfo(ejecutable) With {
                        .UseShellExecute = False,
                        .CreateNoWindow = True,
                        .WorkingDirectory = System.AppContext.BaseDirectory
                    }
                    ' Each ArgumentList entry is passed as its own argument, so a razon social
                    ' with spaces or quotes arrives as a single value and cannot split into extra
                    ' flags.
                    psi.ArgumentList.Add("--preparar-base")
                    psi.ArgumentList.Add("--esquema")
                    psi.ArgumentList.Add(esquema)
                    psi.ArgumentList.Add("--razon")
                    psi.ArgumentList.Add(req.RazonSocial.Trim())
                    ' --rfc and --codigo are sent only when they have non-blank text, so blank
                    ' fields never reach the child as empty arguments.
                    If Not String.IsNullOrWhiteSpace(req.Rfc) Then
                        psi.ArgumentList.Add("--rfc")
                        psi.ArgumentList.Add(req.Rfc.Trim())
                    End If
                    If Not String.IsNullOrWhiteSpace(req.Codigo) Then
                        psi.ArgumentList.Add("--codigo")
                        psi.ArgumentList.Add(req.Codigo.Trim())
                    End If
                    ' The child is not awaited, so a 200 here only means the process started. Any
                    ' failure inside --preparar-base never reaches this response or the catch
                    ' block below.
                    Using hijo As Process = Process.Start(psi)
                    End Using

                    ' Logged with id 0 because the new company only exists once the child
                    ' finishes. This entry is written even if the child later fails.
                    Bitacora.RegistrarBitacora("CREAR_EMPRESA", "sis_instalacion_empresas", 0,
                        "Esquema " & esquema & " (" & req.RazonSocial.Trim() & ")")

                    ' No reinicia. La empresa aparece sola en el selector de
                    ' /api/sistema/empresas cuando el timer rearma el catálogo
                    ' (~1 min); no hay más que decirle al backend.
                    Return Results.Ok(New ResultadoSimpleDTO With {
                        .Exito = True,
                        .Mensaje = "Creando la empresa '" & req.RazonSocial.Trim() &
                            "' (esquema " & esquema &
                            "). Aparece en /api/sistema/empresas en ~1 minuto; no reinicia el servicio."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Almacenes ya importados de la empresa (rutinas Almacenes Access /
        ' Caja Chica RePoPe). El wizard los ofrece para unificar almacenes
        ' cuando llegan datos de otro sistema (otro giro).
        app.MapGet("/api/importaciones/almacenes-empresa/{empresaId}",
            Function(empresaId As Integer) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerAlmacenesEmpresa(empresaId))
            End Function)

        ' Aplica las rutinas de almacenes usando un almacén existente ya resuelto
        ' por el fusionador del wizard (UPDATE en vez de INSERT, sin duplicar).
        app.MapPost("/api/importaciones/almacenes/merge",
            Function(req As AplicarAlmacenesMergeRequestDTO) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                ' Each row is reduced to a (Codigo, Nombre) tuple. All other row fields are
                ' dropped before the merge.
                Return Results.Ok(ImportacionesServerPos.AplicarAlmacenesConMerge(
                    req.AlmacenExistenteId,
                    req.SucursalId,
                    req.Filas.Select(Function(f) (f.Codigo, f.Nombre)).ToList(),
                    req.CodigoPrincipal,
                    req.EmpresaId))
            End Function)

        ' Suelta todas las cajas de la empresa al almacén principal (PRINCIPAL).
        app.MapPost("/api/importaciones/cajas/ligar-almacen",
            Function(empresaId As Integer?) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                ' Same nullable pattern as procesar-saldos-iniciales: a missing empresaId gets an
                ' explicit 400 message.
                If Not empresaId.HasValue Then _
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta empresaId."})
                Return Results.Ok(ImportacionesServerPos.LigarCajasAlmacenPrincipal(empresaId.Value))
            End Function)

        ' Listas de precio ya importadas de la empresa (rutinas sucursal /
        ' almacenes Access / Caja Chica RePoPe). El wizard las ofrece para
        ' fusionar listas cuando llegan datos de otro sistema (otro giro).
        app.MapGet("/api/importaciones/listas-precio-empresa/{empresaId}",
            Function(empresaId As Integer) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                Return Results.Ok(ImportacionesServerPos.ObtenerListasPrecioEmpresa(empresaId))
            End Function)

        ' Fusiona dos listas de precio (la de otro sistema absorbe a la usada
        ' por nombre): reasigna clientes y precios y da de baja la absorbida.
        app.MapPost("/api/importaciones/listas-precio/fusionar",
            Function(req As FusionarListaPrecioRequestDTO) As IResult
                If Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                ' Argument order matters: IdHuerfana is the list absorbed and retired, and
                ' IdOficial is the one that keeps the clients and prices.
                Return Results.Ok(ImportacionesServerPos.FusionarListaPrecio(req.IdHuerfana, req.IdOficial, req.EmpresaId))
            End Function)

        ' Destino del archivo en DCCOEM + switch de crear/actualizar en el wizard.
        ' Pinta las filas esperadas (crear) y las ya presentes (actualizar $) de la
        ' tabla Destino — el conteo mismo lo saca contarFilasDestino() del Front.
        app.MapGet("/api/importaciones/contar-filas-destino",
            Function(origen As String, codigo As String, empresaId As Integer?) As IResult
                ' Each source checks its own permission. ACCESS uses the parent impAccess check,
                ' and RP_PGADMIN uses impRpPgAdmin. The comparison is an exact string match.
                If origen = "ACCESS" AndAlso Not TienePermisoAccess() Then Return SinPermisoImportaciones()
                If origen = "RP_PGADMIN" AndAlso Not Sesion.TienePermiso("impRpPgAdmin") Then Return SinPermisoImportaciones()
                Dim n = ImportacionesServerPos.ContarFilasDestino(origen, codigo, empresaId)
                ' When there is no count, the response is 404 rather than a zero, so the wizard
                ' can tell "nothing to count" apart from "0 rows".
                If Not n.HasValue Then Return Results.NotFound()
                Return Results.Ok(New IdResponseDTO With {.Id = n.Value})
            End Function)

    End Sub

End Module
End Namespace
