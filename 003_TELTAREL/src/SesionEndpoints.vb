Imports System.IO
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.RateLimiting
Imports Npgsql
Imports TELTAREL.Contratos

Namespace TELTAREL
''' <summary>
''' Module fields are process-wide rather than per request or per session, so the identity cache
''' below is shared by every caller that reaches the health route.
''' </summary>
Public Module SesionEndpoints

    ''' <summary>
    ''' Empresa y sucursal de esta instalacion. Se guarda en cache 5 minutos; despues se vuelve
    ''' a preguntar a la base.
    ''' </summary>
    Private identidadEnCache As IdentidadSitioDTO = Nothing
    ''' <summary>
    ''' UTC time of the last identity load; Date.MinValue paired with a Nothing cache means nothing
    ''' has been loaded yet, so the next IdentidadDeEstaCaja call always goes to SincronizacionPos.
    ''' </summary>
    Private identidadLeidaEn As Date = Date.MinValue

    ''' <summary>Si el esquema esta registrado y activo en esta instalacion.</summary>
    Private Function EmpresaRegistrada(esquema As String) As Boolean
        ' Any exception, whether from opening the connection or from running the query, becomes
        ' False, so during a database outage the login route answers that the company does not
        ' exist instead of failing with an error.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' The table is schema-qualified with global, so the lookup finds the shared
                ' installation list whichever company schema the connection works in; inactive
                ' rows never count.
                Using cmd As New NpgsqlCommand("SELECT 1 FROM global.sis_instalacion_empresas WHERE esquema = @e AND activo", cn)
                    ' The name is trimmed here and again where the login handler stores it, so "
                    ' norte " and "norte" match the same row. A Nothing argument would throw, but
                    ' the login route only calls this after its blank check.
                    cmd.Parameters.AddWithValue("@e", esquema.Trim())
                    ' ExecuteScalar yields Nothing when no row matches, so existence is the whole
                    ' test; the selected constant is never read.
                    Return cmd.ExecuteScalar() IsNot Nothing
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reuses the cached identity while it is under five minutes old and otherwise reloads it and
    ''' restarts the clock. Example: loaded at minute 0, a call at 4 min 59 s returns the cache, and
    ''' one at exactly 5 min reloads because TotalMinutes is no longer below 5.
    ''' </summary>
    Private Function IdentidadDeEstaCaja() As IdentidadSitioDTO
        If identidadEnCache IsNot Nothing Then
            ' Both sides use UtcNow, so a local time-zone or daylight-saving shift cannot stretch
            ' or shrink the five-minute window.
            If (Date.UtcNow - identidadLeidaEn).TotalMinutes < 5 Then Return identidadEnCache
        End If
        ' If the loader returns Nothing, the check above fails on every call and the identity is
        ' reloaded each time. An exception from the loader propagates to the caller, and the
        ' health route only calls this after the database answered.
        identidadEnCache = SincronizacionPos.IdentidadDeLaInstalacion()
        identidadLeidaEn = Date.UtcNow
        Return identidadEnCache
    End Function

    ''' <summary>Olvida la identidad cacheada para que se vuelva a leer.</summary>
    Public Sub OlvidarIdentidad()
        ' Clearing both fields makes the next IdentidadDeEstaCaja call reload, however recently
        ' the last load happened.
        identidadEnCache = Nothing
        identidadLeidaEn = Date.MinValue
    End Sub

    ''' <summary>
    ''' Si el hash guardado es de un modelo viejo, al primer login correcto se guarda con el
    ''' modelo actual. Si la actualizacion falla, no impide la entrada.
    ''' </summary>
    Private Sub MigrarHashSiHaceFalta(cn As NpgsqlConnection, usuarioId As Integer, password As String, hashGuardado As String)
        ' Returns early when the stored hash already uses the current scheme, so most logins pay
        ' for no UPDATE.
        If Not PasswordPos.NecesitaRehash(hashGuardado) Then Return
        Try
            ' Runs on the caller's already open connection, the same one the user row was read
            ' from. The unqualified table name therefore resolves in that connection's schema, and
            ' the connection must have no open reader.
            Using cmd As New NpgsqlCommand("UPDATE sis_usuarios SET password_hash=@p WHERE id=@id", cn)
                ' Re-hashes the plaintext the caller just accepted. Both callers in this module
                ' reach here only after the password passed either the identity check or
                ' PasswordPos.Verificar.
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(password))
                cmd.Parameters.AddWithValue("@id", usuarioId)
                ' Any failure is swallowed: the old hash stays in place, the login still succeeds,
                ' and the next accepted login tries the migration again.
                cmd.ExecuteNonQuery()
            End Using
        Catch
            ' la migracion espera a otro login.
        End Try
    End Sub

    ''' <summary>
    ''' La version obligatoria configurada en el servidor; si no se puede leer, la ultima
    ''' obligatoria conocida por el codigo.
    ''' </summary>
    Private Function ObligatoriaDesdeSegura() As String
        ' Prefers the server-configured minimum client version. Any exception falls back to the
        ' version known in code, so a failed settings read does not fail the health or
        ' cajas-siguen replies.
        Try
            Return AjustesServidorPos.ObligatoriaDesde()
        Catch
            Return VersionPos.UltimaObligatoria()
        End Try
    End Function

    ''' <summary>
    ''' Adds every route to the app's endpoint table. It is meant to be called once while the app is
    ''' being built, before it serves requests, because a second call would register the same route
    ''' patterns again.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Las empresas (esquemas) activas de esta instalacion
        app.MapGet("/api/sistema/empresas", Function()
                                                ' The list starts empty and is returned even if the
                                                ' query throws, so clients receive an empty array
                                                ' rather than an error when the global table cannot
                                                ' be read.
                                                Dim res As New List(Of EmpresaInstalacionDTO)
                                                Try
                                                    Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                        cn.Open()
                                                        ' Ordered by orden and then by nombre, so companies
                                                        ' that share an orden value appear alphabetically,
                                                        ' and only active entries are listed.
                                                        Using cmd As New NpgsqlCommand("SELECT esquema, codigo, nombre FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, nombre", cn)
                                                            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                                                While rd.Read()
                                                                    ' GetString throws on a NULL column. Such a row ends
                                                                    ' the loop, and the Catch lets the rows already
                                                                    ' added be returned as a partial list.
                                                                    res.Add(New EmpresaInstalacionDTO With {.Esquema = rd.GetString(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)})
                                                                End While
                                                            End Using
                                                        End Using
                                                    End Using
                                                Catch
                                                    ' si no se puede leer, la lista queda vacia.
                                                End Try
                                                Return Results.Ok(res)
                                            End Function)

        ' Login. Publico (no manda token): autentica y devuelve el token y el contexto.
        ' Limitado por la politica "auth".
        app.MapPost("/api/sesion/login", Function(req As LoginRequestDTO, http As HttpContext)
                                             ' Only a non-blank Empresa triggers validation.
                                             ' Without one, both the registration check and the
                                             ' assignment to Sesion.EsquemaDeLaSesion are skipped.
                                             If Not String.IsNullOrWhiteSpace(req.Empresa) Then
                                                 ' The 400 message echoes the name exactly as the
                                                 ' client sent it, untrimmed, even though the check
                                                 ' itself used the trimmed value.
                                                 If Not EmpresaRegistrada(req.Empresa) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "La empresa '" & req.Empresa & "' no existe en esta instalacion."})
                                                 ' Assigned before the connection below is opened and
                                                 ' before any credential check, using the same
                                                 ' trimmed value EmpresaRegistrada validated.
                                                 Sesion.EsquemaDeLaSesion = req.Empresa.Trim()
                                             End If
                                             Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                 cn.Open()
                                                 ' These stay 0 and empty only on paths that return
                                                 ' early. Every path that continues past the user
                                                 ' query has filled them from a user row.
                                                 Dim uid As Integer = 0, unom As String = "", ulogin As String = ""

                                                 ' Caja de prueba: solo en entornos de prueba.
                                                 Dim esPru As Boolean = CajaPruebaPos.EsCajaPrueba(req.Usuario)
                                                 ' Test cashier accounts are admitted only when
                                                 ' EntornoDePrueba confirms a test environment on
                                                 ' this connection. Elsewhere they get a bare 401,
                                                 ' and the Asegurar step never runs.
                                                 If esPru Then
                                                     If Not CajaPruebaPos.EntornoDePrueba(cn) Then Return Results.Unauthorized()
                                                     Try
                                                         ' Prepares the test account before the normal lookup
                                                         ' below reads it. Any failure is returned as 400
                                                         ' carrying the exception text.
                                                         CajaPruebaPos.Asegurar(cn)
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End If

                                                 ' Supervisor de prueba: solo en entornos de prueba.
                                                 Dim esSpv As Boolean = CajaPruebaPos.EsSupervisorPrueba(req.Usuario)
                                                 ' The test supervisor follows the same pattern: 401
                                                 ' outside a test environment, and 400 with the
                                                 ' exception message if AsegurarSupervisor fails.
                                                 If esSpv Then
                                                     If Not CajaPruebaPos.EntornoDePrueba(cn) Then Return Results.Unauthorized()
                                                     Try
                                                         CajaPruebaPos.AsegurarSupervisor(cn)
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End If

                                                 ' Si hay identidades, ellas autentican y se revisa el acceso a la empresa elegida.
                                                 Dim hayIdentidades As Boolean = IdentidadesPos.HayIdentidades(cn) AndAlso Not esPru AndAlso Not esSpv
                                                 Dim identidad As IdentidadesPos.Identidad = Nothing
                                                 If hayIdentidades Then
                                                     ' Nothing means the identity credentials were
                                                     ' rejected, answered with a bare 401 before any
                                                     ' company-specific check runs.
                                                     identidad = IdentidadesPos.Autenticar(cn, req.Usuario, req.Password)
                                                     If identidad Is Nothing Then Return Results.Unauthorized()

                                                     ' A blank or missing Empresa falls back to
                                                     ' Conexion.EsquemaEmpresa. For example, a request
                                                     ' with no Empresa is checked for access to the
                                                     ' default schema.
                                                     Dim esquemaSeleccionado As String = (If(req.Empresa, "")).Trim()
                                                     If esquemaSeleccionado = "" Then esquemaSeleccionado = Conexion.EsquemaEmpresa
                                                     ' The identity's id and its TodasLasEmpresas flag
                                                     ' both go to TieneAcceso. A refusal yields 403 with
                                                     ' an explanatory message, which tells it apart from
                                                     ' the 401 for bad credentials.
                                                     If Not IdentidadesPos.TieneAcceso(cn, identidad.Id, esquemaSeleccionado, identidad.TodasLasEmpresas) Then
                                                         Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Tu usuario existe pero no tiene acceso a esta empresa. Pide que te la asignen."}, statusCode:=403)
                                                     End If
                                                 End If

                                                 ' El usuario de esta empresa: id, nombre y login. Si su vigencia temporal ya
                                                 ' vencio, no entra.
                                                 Dim hash As String = Nothing
                                                 ' One query reads the active user together with the
                                                 ' latest expiry among its active temporary counters.
                                                 ' Without such a counter, COALESCE supplies a
                                                 ' far-future sentinel, so permanent users never
                                                 ' expire. The citext cast makes the login match
                                                 ' case-insensitive.
                                                 Using cmd As New NpgsqlCommand("SELECT u.id, u.nombre, u.usuario, u.password_hash,
COALESCE((SELECT MAX(c.vigencia_hasta) FROM inv_contadores c WHERE c.usuario_id=u.id AND c.es_temporal=true AND c.activo=true), '9999-12-31') vence
FROM sis_usuarios u WHERE u.usuario=@u::citext AND u.activo=true", cn)
                                                     ' A Nothing Usuario becomes an empty string and is
                                                     ' trimmed, the same normalization the follow-up
                                                     ' existence check uses.
                                                     cmd.Parameters.AddWithValue("@u", (If(req.Usuario, "")).Trim())
                                                     Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                                         ' No active user row was found. With identities the
                                                         ' person already proved who they are, so a 403
                                                         ' explains whether the local account is inactive or
                                                         ' missing. Without identities, the reply is a bare
                                                         ' 401.
                                                         If Not rd.Read() Then
                                                             ' Con identidades se explica si el usuario esta dado de baja o no existe
                                                             ' en esta empresa; sin ellas, solo Unauthorized.
                                                             If hayIdentidades Then
                                                                 ' The reader must be closed before another command
                                                                 ' runs on this connection, because Npgsql permits
                                                                 ' only one open reader per connection.
                                                                 rd.Close()
                                                                 Dim inactivoAqui As Boolean
                                                                 Using ck As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM sis_usuarios WHERE usuario=@u::citext AND NOT activo)", cn)
                                                                     ck.Parameters.AddWithValue("@u", (If(req.Usuario, "")).Trim())
                                                                     ' EXISTS always returns exactly one boolean row, so
                                                                     ' ExecuteScalar cannot yield Nothing here.
                                                                     inactivoAqui = Convert.ToBoolean(ck.ExecuteScalar())
                                                                 End Using
                                                                 Return Results.Json(New ErrorResponseDTO With {.Mensaje = If(inactivoAqui, "Tu usuario en esta empresa esta dado de baja.", "Tienes acceso a esta empresa pero no tienes usuario configurado en ella. Pide que te lo den de alta.")}, statusCode:=403)
                                                             End If
                                                             Return Results.Unauthorized()
                                                         End If
                                                         ' The hash is stored outside the reader so
                                                         ' MigrarHashSiHaceFalta can use it after the
                                                         ' reader's Using has closed it. That lets the UPDATE
                                                         ' share this connection.
                                                         hash = CompatibilidadPg.GetString(rd, "password_hash")
                                                         ' Con identidades la clave ya se verifico; aqui solo se toma el usuario
                                                         ' de esta empresa.
                                                         If Not hayIdentidades AndAlso Not PasswordPos.Verificar(req.Password, hash) Then Return Results.Unauthorized()
                                                         ' Only the date part is compared. A counter valid
                                                         ' through today still admits the user, and from the
                                                         ' next day on the login is rejected. Example: vence
                                                         ' equal to today passes, while vence equal to
                                                         ' yesterday returns 401.
                                                         If CompatibilidadPg.GetDateTime(rd, "vence").Date < Date.Today Then Return Results.Unauthorized()
                                                         uid = CompatibilidadPg.GetInt32(rd, "id")
                                                         unom = CompatibilidadPg.GetString(rd, "nombre")
                                                         ulogin = CompatibilidadPg.GetString(rd, "usuario")
                                                     End Using
                                                 End Using

                                                 ' Actualiza el hash si es de un modelo viejo.
                                                 MigrarHashSiHaceFalta(cn, uid, req.Password, hash)

                                                 ' EsquemaEmpresa records the requested name, which
                                                 ' may be empty. It does not record the fallback
                                                 ' schema that was used for the access check.
                                                 Dim ctx As New ContextoSesion With {.EsquemaEmpresa = (If(req.Empresa, "")).Trim(), .UsuarioActualID = uid, .NombreUsuarioActual = unom, .LoginActual = ulogin}
                                                 Sesion.Actual = ctx
                                                 ' Called after Sesion.Actual is assigned and before
                                                 ' the token is created, on the same connection that
                                                 ' read the user.
                                                 Sesion.CargarPermisos(cn)   ' Cache de permisos del usuario: se carga una vez por login.
                                                 ' A missing header yields an empty string, and the
                                                 ' audit text leaves it out. Example: version header
                                                 ' "3.7" with no equipo header logs "Inicio de sesion
                                                 ' · 3.7".
                                                 Dim verCaja As String = http.Request.Headers("X-TELTAREL-Version").ToString().Trim()
                                                 Dim equipoCaja As String = http.Request.Headers("X-TELTAREL-Equipo").ToString().Trim()
                                                 Bitacora.RegistrarBitacora("LOGIN", "usuarios", uid, "Inicio de sesion" + If(verCaja = "", "", " · " + verCaja) + If(equipoCaja = "", "", " · " + equipoCaja))
                                                 ' RemoteIpAddress can be Nothing, for instance
                                                 ' without a TCP peer, so an empty string is passed
                                                 ' instead. The terminal header goes through
                                                 ' untrimmed, unlike version and equipo.
                                                 TerminalesPos.Anotar(http.Request.Headers("X-TELTAREL-Terminal").ToString(), equipoCaja, verCaja, (If(http.Connection.RemoteIpAddress?.ToString(), "")))
                                                 ' The token is issued last, after audit logging and
                                                 ' terminal registration. It is created from the same
                                                 ' ctx object that is returned alongside it in the
                                                 ' body.
                                                 Dim token As String = SesionStore.CrearToken(ctx)
                                                 Return Results.Ok(New LoginResponseDTO With {.Token = token, .Contexto = ctx})
                                             End Using
                                         End Function).RequireRateLimiting("auth")

        ' Decimales y formato de fecha de la empresa, en una sola llamada.
        app.MapGet("/api/sistema/decimales", Function() Results.Ok(New DecimalesConfigDTO With {.DecimalesGeneral = FormatoPos.DecimalesGeneral, .DecimalesFiscal = FormatoPos.DecimalesFiscal, .FormatoFecha = FormatoPos.FormatoFecha}))

        ' Preferencias de busqueda de la empresa.
        app.MapGet("/api/sistema/preferencias-busqueda", Function()
                                                             Dim ec = EmpresaConfigPos.ObtenerConfiguracion()
                                                             ' A missing configuration yields False rather than
                                                             ' an error, so clients always receive a boolean.
                                                             Return Results.Ok(New PreferenciasBusquedaDTO With {.SoloConSaldoPorDefecto = ec IsNot Nothing AndAlso ec.BuscarSoloConSaldo})
                                                         End Function)

        ' El modo de margen de la empresa (VENTA si no hay configuracion).
        app.MapGet("/api/sistema/margen-modo", Function()
                                                   Dim ec = EmpresaConfigPos.ObtenerConfiguracion()
                                                   ' A missing configuration defaults to VENTA.
                                                   ' Otherwise the stored MargenModo is returned
                                                   ' exactly as saved.
                                                   Return Results.Ok(New MargenModoDTO With {.Modo = If(ec Is Nothing, "VENTA", ec.MargenModo)})
                                               End Function)

        ' Nombre de la empresa y datos de la licencia para la pantalla "Acerca de".
        app.MapGet("/api/sistema/about", Function()
                                             Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                 cn.Open()
                                                 ' The company configuration is a single row keyed
                                                 ' id=1, read here on a connection opened just for
                                                 ' this request.
                                                 Using cmd As New NpgsqlCommand("SELECT nombre,version_licencia,estado_licencia FROM sis_empresa_configuracion WHERE id=1", cn)
                                                     Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                                         ' When no such row exists, fixed placeholder values
                                                         ' are returned with status 200 instead of 404.
                                                         If Not rd.Read() Then Return Results.Ok(New AboutInfoDTO With {.Nombre = "Mi empresa", .VersionLicencia = "ESCRITORIO", .EstadoLicencia = "EVALUACION"})
                                                         ' Ordinals follow the SELECT list: nombre, then
                                                         ' version_licencia, then estado_licencia. A NULL in
                                                         ' any of them makes GetString throw.
                                                         Return Results.Ok(New AboutInfoDTO With {.Nombre = rd.GetString(0), .VersionLicencia = rd.GetString(1), .EstadoLicencia = rd.GetString(2)})
                                                     End Using
                                                 End Using
                                             End Using
                                         End Function)

        ' Estado de la licencia.
        app.MapGet("/api/sistema/licencia", Function() Results.Ok(EmpresaConfigPos.ObtenerEstadoLicencia()))

        ' El texto de la solicitud de licencia.
        app.MapGet("/api/sistema/licencia/solicitud", Function() Results.Ok(New SolicitudLicenciaDTO With {.Texto = LicenciaPos.CrearSolicitud()}))

        ' Importa una licencia. Con el sistema activo, hace falta el permiso sisModulos.
        app.MapPost("/api/sistema/licencia/importar", Function(req As ImportarLicenciaRequestDTO)
                                                          ' The permission check applies only while the state
                                                          ' is exactly "ACTIVO". Any other state skips it and
                                                          ' goes straight to the import.
                                                          If LicenciaEstadoPos.EstadoDelSistema().Estado = "ACTIVO" Then
                                                              Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                                  cn.Open()
                                                                  ' Checks sisModulos for Sesion.UsuarioActualID on a
                                                                  ' short-lived connection that is disposed before the
                                                                  ' import runs.
                                                                  If Not Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos") Then Return Results.Json(New ImportacionLicenciaDTO With {.Exito = False, .Mensaje = "No tiene permiso para cambiar la licencia."}, statusCode:=403)
                                                              End Using
                                                          End If
                                                          ' The second argument is True. The result is
                                                          ' returned with status 200 whether or not it reports
                                                          ' success, so clients must read Exito.
                                                          Dim res As ImportacionLicenciaDTO = LicenciaPos.ImportarLicencia(req.Contenido, True)
                                                          ' Runs after every import that returns, successful
                                                          ' or not, and before the reply is sent.
                                                          LicenciaEstadoPos.OlvidarEstado()
                                                          Return Results.Ok(res)
                                                      End Function)

        ' Estado de la activacion de la licencia.
        app.MapGet("/api/sistema/licencia/activacion", Function() Results.Ok(LicenciaActivacionPos.Estado()))

        ' Confirma la activacion.
        app.MapPost("/api/sistema/licencia/activacion/confirmar", Function()
                                                                      If LicenciaEstadoPos.EstadoDelSistema().Estado = "ACTIVO" Then
                                                                          ' Denegado returns Nothing when the permission is
                                                                          ' present and otherwise a finished IResult, which is
                                                                          ' returned unchanged. As with the import route, this
                                                                          ' applies only while the state is ACTIVO.
                                                                          Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                                          If neg IsNot Nothing Then Return neg
                                                                      End If
                                                                      ' Called with True and False. The reply is a fresh
                                                                      ' Estado() read taken after OlvidarEstado, not
                                                                      ' Confirmar's own result.
                                                                      LicenciaActivacionPos.Confirmar(True, False)
                                                                      LicenciaEstadoPos.OlvidarEstado()
                                                                      Return Results.Ok(LicenciaActivacionPos.Estado())
                                                                  End Function)

        ' Activa la licencia con la serie indicada.
        app.MapPost("/api/sistema/licencia/activacion/activar", Function(req As ActivarLicenciaRequestDTO)
                                                                    If LicenciaEstadoPos.EstadoDelSistema().Estado = "ACTIVO" Then
                                                                        Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                                        If neg IsNot Nothing Then Return neg
                                                                    End If
                                                                    ' A missing body or Serie becomes an empty string
                                                                    ' through the null-conditional operator, so Activar
                                                                    ' never receives Nothing.
                                                                    Dim efecto = LicenciaActivacionPos.Activar((If(req?.Serie, "")))
                                                                    LicenciaEstadoPos.OlvidarEstado()
                                                                    Return Results.Ok(efecto)
                                                                End Function)

        ' Catalogo de modulos
        app.MapGet("/api/sistema/modulos", Function() Results.Ok(LicenciaPos.ObtenerModulos()))

        ' Otorga la prueba de modulos.
        app.MapPost("/api/sistema/licencia/demo", Function(req As OtorgarDemoRequestDTO)
                                                      Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                          cn.Open()
                                                          ' Unlike the licence routes above, this permission
                                                          ' check applies in every licence state.
                                                          If Not Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos") Then Return Results.Json(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = "No tiene permiso para activar la prueba."}, statusCode:=403)
                                                      End Using
                                                      Try
                                                          ' Exceptions from OtorgarDemo come back with status
                                                          ' 200 and Exito False, so clients must read Exito
                                                          ' rather than the HTTP status.
                                                          Return Results.Ok(LicenciaPos.OtorgarDemo(req.Modulos, req.Dias))
                                                      Catch ex As Exception
                                                          Return Results.Ok(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' Enciende o apaga un paquete o un modulo.
        app.MapPost("/api/sistema/paquetes/interruptor", Function(req As InterruptorModuloRequestDTO)
                                                             Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                                 cn.Open()
                                                                 ' The permission check is unconditional, as for the
                                                                 ' demo route, and runs on a connection closed before
                                                                 ' the switch is changed.
                                                                 If Not Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos") Then Return Results.Json(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = "No tiene permiso para cambiar los modulos."}, statusCode:=403)
                                                             End Using
                                                             ' The call returns a pair: the first item is success
                                                             ' and the second the message. Both map onto
                                                             ' ResultadoSimpleDTO with status 200 either way.
                                                             Dim res = LicenciaPos.CambiarInterruptorPaquete(req.Codigo, req.Encendido)
                                                             Return Results.Ok(New ResultadoSimpleDTO With {.Exito = res.Item1, .Mensaje = res.Item2})
                                                         End Function)

        ' Same shape as the package switch above, including the permission check and the 200
        ' status on failure, but it calls CambiarInterruptor for a single module code.
        app.MapPost("/api/sistema/modulos/interruptor", Function(req As InterruptorModuloRequestDTO)
                                                            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                                cn.Open()
                                                                If Not Sesion.UsuarioTienePermiso(cn, Sesion.UsuarioActualID, "sisModulos") Then Return Results.Json(New ResultadoSimpleDTO With {.Exito = False, .Mensaje = "No tiene permiso para cambiar los modulos."}, statusCode:=403)
                                                            End Using
                                                            Dim res = LicenciaPos.CambiarInterruptor(req.Codigo, req.Encendido)
                                                            Return Results.Ok(New ResultadoSimpleDTO With {.Exito = res.Item1, .Mensaje = res.Item2})
                                                        End Function)

        ' Definicion del teclado
        app.MapGet("/api/sistema/teclado", Function() Results.Ok(TecladoDefinicion.ComoDTO()))

        ' Definicion de campos de gasto
        app.MapGet("/api/sistema/gasto", Function()
                                             ' If loading the expense families or choosing the
                                             ' default fails, famOtro stays 0, and the expense
                                             ' definition is still returned rather than an error.
                                             Dim famOtro As Integer = 0
                                             Try
                                                 famOtro = GastoDefinicion.FamiliaPorOmision(FamiliasGastoPos.ObtenerFamilias(False))
                                             Catch
                                                 famOtro = 0
                                             End Try
                                             Return Results.Ok(GastoDefinicion.ComoDTO(famOtro))
                                         End Function)

        ' Definicion de la matriz
        app.MapGet("/api/sistema/matriz", Function(total As Integer?) Results.Ok(MatrizDefinicion.ComoDTO(total.GetValueOrDefault())))

        ' El certificado raiz que firmo los certificados LAN de esta instalacion
        app.MapGet("/api/certificado/raiz", Function() Results.File(CertificadoLan.RaizPublica(Path.Combine(AppContext.BaseDirectory, "certificados")), "application/x-x509-ca-cert", "teltarel-raiz.cer"))

        ' Salud del servidor
        app.MapGet("/api/sistema/salud", Function()
                                             Dim bdViva As Boolean = False
                                             Dim verBd As String = ""
                                             ' bdViva becomes True only after both opening the
                                             ' connection and reading server_version succeed, so
                                             ' the version query doubles as the reachability test.
                                             Try
                                                 Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                     cn.Open()
                                                     Using cmd As New NpgsqlCommand("SELECT current_setting('server_version')", cn)
                                                         verBd = Convert.ToString(cmd.ExecuteScalar())
                                                     End Using
                                                 End Using
                                                 bdViva = True
                                             Catch
                                                 bdViva = False
                                             End Try
                                             ' Empresa/sucursal de esta instalacion y la licencia con su motivo
                                             Dim identidad As IdentidadSitioDTO = If(bdViva, IdentidadDeEstaCaja(), New IdentidadSitioDTO)
                                             Dim licencia = If(bdViva, LicenciaEstadoPos.EstadoDelSistema(), New LicenciaEstadoPos.EstadoSistemaLicencia)
                                             ' Estado is always "activo" whatever the database
                                             ' does, and Version is the same literal used by the
                                             ' update routes. ModoCandado and
                                             ' ObligatoriaDesdeSegura run even when bdViva is
                                             ' False, and the warnings list is empty in that case.
                                             Return Results.Ok(New SaludDTO With {.Estado = "activo", .Version = "3.760", .Licencia = licencia.Estado, .LicenciaMotivo = licencia.Motivo, .LicenciaDias = licencia.Dias, .LicenciaCandado = LicenciaEstadoPos.ModoCandado(), .ObligatoriaDesde = ObligatoriaDesdeSegura(), .BdAlcanzable = bdViva, .BaseDatos = Conexion.BaseDatos, .HostBd = Conexion.Server, .VersionBd = verBd, .Empresa = identidad.Empresa, .Sucursal = identidad.Sucursal, .IdentidadDeclarada = identidad.Declarada, .IdentidadAmbigua = identidad.Ambigua, .Avisos = If(bdViva, AvisosSistemaPos.Obtener(), New List(Of String))})
                                         End Function)

        ' Autorizacion de supervisor: valida usuario, clave y permiso, y emite la ficha.
        app.MapPost("/api/sesion/autorizar-supervisor", Function(req As AutorizarSupervisorRequestDTO)
                                                            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                                cn.Open()
                                                                Dim phash As String = Nothing
                                                                ' The user matches only if the autorizaSupervisor
                                                                ' right is granted. A user-level permission row with
                                                                ' a non-NULL value takes precedence over the
                                                                ' profile's row, and when neither exists the result
                                                                ' is false. Example: the profile grants it but the
                                                                ' user row says false, so there is no match.
                                                                Using cmd As New NpgsqlCommand("SELECT u.id, u.nombre, u.password_hash FROM sis_usuarios u
WHERE u.usuario = @u::citext AND u.activo = true
AND COALESCE(
      (SELECT p.puede_abrir FROM sis_permisos p
         INNER JOIN sis_formularios f ON f.id = p.formulario_id
        WHERE p.usuario_id = u.id AND f.nombre_formulario = 'autorizaSupervisor'),
      (SELECT pp.puede_abrir FROM sis_perfil_permisos pp
         INNER JOIN sis_formularios f ON f.id = pp.formulario_id
        WHERE pp.perfil_id = u.perfil_id AND f.nombre_formulario = 'autorizaSupervisor'),
      false) = true", cn)
                                                                    cmd.Parameters.AddWithValue("@u", (If(req.Usuario, "")).Trim())
                                                                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()

                                                                        ' Defined once so the unknown-user and
                                                                        ' wrong-password branches write the same audit
                                                                        ' entry. Entity defaults to sis_fichas_autorizacion
                                                                        ' and operation to "(sin operacion)" when blank, and
                                                                        ' the typed user name is recorded trimmed.
                                                                        Dim notificarSiFalla As Action = Sub()
                                                                                                             Bitacora.RegistrarBitacora("INTENTO_AUTORIZACION_FALLIDO", (If(String.IsNullOrWhiteSpace(req.Entidad), "sis_fichas_autorizacion", req.Entidad)), JsonTextoFlexible.ATexto(req.EntidadId), "Clave de supervisor rechazada (usuario tecleado: '" & (If(req.Usuario, "")).Trim() & "') para " & (If(String.IsNullOrWhiteSpace(req.Operacion), "(sin operacion)", req.Operacion)))
                                                                                                         End Sub
                                                                        If Not rd.Read() Then
                                                                            notificarSiFalla() ' usuario inexistente o sin permiso de autorizar
                                                                            ' The same message covers a missing user, a missing
                                                                            ' permission and, below, a wrong password, so the
                                                                            ' reply never says which check failed.
                                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Usuario, contrasena o permiso de autorizacion incorrectos."})
                                                                        End If
                                                                        phash = CompatibilidadPg.GetString(rd, "password_hash")

                                                                        If Not PasswordPos.Verificar(req.Password, phash) Then
                                                                            notificarSiFalla()
                                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Usuario, contrasena o permiso de autorizacion incorrectos."})
                                                                        End If

                                                                        ' Ordinals 0 and 1 are id and nombre from the SELECT
                                                                        ' list, read before the reader is closed.
                                                                        Dim idSup As Integer = rd.GetInt32(0)
                                                                        Dim resp As New SupervisorAutorizadoDTO With {.UsuarioId = idSup, .UsuarioNombre = rd.GetString(1)}
                                                                        ' Closed before MigrarHashSiHaceFalta, whose UPDATE
                                                                        ' runs on this same connection and cannot while a
                                                                        ' reader is open.
                                                                        rd.Close()

                                                                        ' La clave correcta del supervisor tambien migra el hash.
                                                                        MigrarHashSiHaceFalta(cn, idSup, req.Password, phash)

                                                                        ' Emite la ficha de autorizacion.
                                                                        resp.Ficha = FichasAutorizacionPos.Emitir(Sesion.UsuarioActualID, idSup, "PASSWORD", req.Operacion, req.Entidad, JsonTextoFlexible.ATexto(req.EntidadId))
                                                                        ' Reached only after the ficha has been issued. The
                                                                        ' ficha links Sesion.UsuarioActualID, the user who
                                                                        ' asked, with idSup, the supervisor who authorized,
                                                                        ' along with the operation and entity from the
                                                                        ' request.
                                                                        Return Results.Ok(resp)

                                                                    End Using

                                                                End Using

                                                            End Using

                                                        End Function).RequireRateLimiting("auth")

        ' Empresa activa
        app.MapGet("/api/sistema/empresa-activa", Function() Results.Ok(New EmpresaActivaDTO With {.EmpresaId = Math.Max(1, Sesion.EmpresaActivaId)}))

        ' Consulta si hay una version nueva publicada para este servidor.
        app.MapGet("/api/sistema/actualizacion", Function()
                                                     ' Requires sisModulos regardless of licence state,
                                                     ' before contacting the update source.
                                                     Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                     If neg IsNot Nothing Then Return neg
                                                     Try
                                                         Dim oferta = ActualizacionServidorPos.Consultar()
                                                         ' Nothing means no version is published for this
                                                         ' product. The reply is still 200, with Hay False
                                                         ' and the installed version literal.
                                                         If oferta Is Nothing Then
                                                             Return Results.Ok(New ActualizacionServidorDTO With {.Producto = ActualizacionServidorPos.Producto, .VersionInstalada = "3.760", .Hay = False, .Mensaje = "No hay ninguna version publicada para este servidor."})
                                                         End If
                                                         ' Hay and Mensaje each call HayVersionNueva
                                                         ' separately. Any exception during the query is
                                                         ' turned into 400 with its message prefixed.
                                                         Return Results.Ok(New ActualizacionServidorDTO With {.Producto = oferta.Producto, .VersionInstalada = "3.760", .VersionPublicada = oferta.Version, .Titulo = oferta.Titulo, .Notas = oferta.Notas, .Tamano = oferta.TamanoLegible, .PublicadaEn = oferta.PublicadaEn, .Hay = ActualizacionServidorPos.HayVersionNueva(oferta), .Mensaje = If(ActualizacionServidorPos.HayVersionNueva(oferta), "Hay una version nueva publicada.", "Este servidor ya esta al dia.")})
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No se pudo comprobar: " & ex.Message})
                                                     End Try
                                                 End Function)

        ' Terminales conocidas por el servidor.
        app.MapGet("/api/sistema/terminales", Function()
                                                  Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                  If neg IsNot Nothing Then Return neg
                                                  Try
                                                      ' Returns the server version literal,
                                                      ' TerminalesPos.UltimoError and the terminal list
                                                      ' together. An exception from either read becomes
                                                      ' 400.
                                                      Return Results.Ok(New TerminalesPos.RespuestaDTO With {.VersionServidor = "3.760", .UltimoError = TerminalesPos.UltimoError, .Terminales = TerminalesPos.Listar()})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Errores reportados por los clientes en los ultimos dias (7 por omision).
        app.MapGet("/api/sistema/errores-cliente", Function(dias As Integer?)
                                                       Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                       If neg IsNot Nothing Then Return neg
                                                       Try
                                                           ' A missing dias becomes 7. Any supplied value,
                                                           ' including 0 or a negative number, is passed to
                                                           ' Listar unchanged.
                                                           Return Results.Ok(ErroresClientePos.Listar(dias.GetValueOrDefault(7)))
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        ' Marca los errores como revisados.
        app.MapPost("/api/sistema/errores-cliente/atender", Function()
                                                                Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                                If neg IsNot Nothing Then Return neg
                                                                Try
                                                                    ' Records the current session user as the one who
                                                                    ' marked the errors as reviewed.
                                                                    ErroresClientePos.Atender(Sesion.UsuarioActualID)
                                                                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Errores marcados como revisados: el aviso se apaga hasta que llegue uno nuevo."})
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Si las cajas siguen la version del servidor.
        app.MapGet("/api/sistema/actualizacion/cajas-siguen", Function()
                                                                  Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                                  If neg IsNot Nothing Then Return neg
                                                                  ' The anonymous object serializes with the property
                                                                  ' names valor and obligatoriaDesde as written. Both
                                                                  ' values are read fresh on each request.
                                                                  Return Results.Ok(New With {.valor = AjustesServidorPos.LeerCajasSiguen(), .obligatoriaDesde = ObligatoriaDesdeSegura()})
                                                              End Function)

        ' Guarda la politica "las cajas siguen al servidor" y regresa como quedo.
        app.MapPost("/api/sistema/actualizacion/cajas-siguen", Function(valor As Boolean?)
                                                                   Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                                   If neg IsNot Nothing Then Return neg
                                                                   ' valor binds from the request, for example
                                                                   ' ?valor=true. When it is absent the reply is 400
                                                                   ' and nothing is stored.
                                                                   If Not valor.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta valor=true|false."})
                                                                   ' Stored as "1" or "0" under cajas_siguen_servidor
                                                                   ' along with the current user's name. The reply
                                                                   ' re-reads the setting instead of echoing the input.
                                                                   AjustesServidorPos.Guardar("cajas_siguen_servidor", If(valor.Value, "1", "0"), Sesion.Actual.NombreUsuarioActual)
                                                                   Return Results.Ok(New With {.valor = AjustesServidorPos.LeerCajasSiguen(), .obligatoriaDesde = ObligatoriaDesdeSegura()})
                                                               End Function)

        ' Descarga e instala la version nueva del servidor.
        app.MapPost("/api/sistema/actualizacion/instalar", Function()
                                                               Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                               If neg IsNot Nothing Then Return neg
                                                               Try
                                                                   Dim oferta = ActualizacionServidorPos.Consultar()
                                                                   ' Re-queries the offer here rather than trusting an
                                                                   ' earlier check, and refuses with 400 when nothing
                                                                   ' newer exists. After this point, download, audit
                                                                   ' entry and install run in that order, so the entry
                                                                   ' is written before Instalar starts the restart.
                                                                   If oferta Is Nothing OrElse Not ActualizacionServidorPos.HayVersionNueva(oferta) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay ninguna version mas nueva que instalar."})

                                                                   ' --- Capturas a medias: se avisan, no se pierden ---
                                                                   Dim abiertos As New List(Of BorradoresDocumentoPos.BorradorDTO)
                                                                   ' Listing open drafts is best-effort. On failure the
                                                                   ' list stays empty, and the installation goes ahead
                                                                   ' without mentioning drafts.
                                                                   Try
                                                                       abiertos = BorradoresDocumentoPos.CapturasAbiertas()
                                                                   Catch
                                                                   End Try

                                                                   ' --- Descarga el paquete ---
                                                                   Dim zipBytes As String = ActualizacionServidorPos.Descargar(oferta, Nothing)

                                                                   ' --- Bitacora ---
                                                                   Bitacora.RegistrarBitacora("ACTUALIZAR_SERVIDOR", "sistema", 0, "De 3.760 a " & oferta.Version & If(abiertos.Count = 0, "", ". Capturas abiertas al momento: " & abiertos.Count & " (" & String.Join("; ", abiertos.Select(Function(b) b.UsuarioNombre & " " & b.TipoDocumentoCodigo & " " & b.RenglonesCuenta & " renglones")) & ")"))

                                                                   ' --- Instala; el servidor se reinicia ---
                                                                   ActualizacionServidorPos.Instalar(zipBytes)
                                                                   ' Reached only if Instalar returned without
                                                                   ' throwing. The reply counts the open drafts and
                                                                   ' names each user once through Distinct; for
                                                                   ' example, drafts by users A, A and B are listed as
                                                                   ' "A, B".
                                                                   Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Instalando la version " & oferta.Version & ". El servidor se va a reiniciar; vuelve a entrar en un minuto." & If(abiertos.Count = 0, "", vbCrLf & vbCrLf & "Hay " & abiertos.Count & " captura(s) a medias en este momento (" & String.Join(", ", abiertos.Select(Function(b) b.UsuarioNombre).Distinct()) & "). NO SE PIERDEN: quedaron guardadas como borrador y se retoman al volver a entrar.")})
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

        ' Reinicia el servicio sin instalar nada.
        app.MapPost("/api/sistema/reiniciar-servicio", Function()
                                                           Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                           If neg IsNot Nothing Then Return neg
                                                           Try
                                                               ' The audit entry is written before the restart
                                                               ' call, so it is recorded even though the service
                                                               ' goes down right after.
                                                               Bitacora.RegistrarBitacora("REINICIAR_SERVICIO", "sistema", 0, "Reinicio del servicio pedido por la API")
                                                               ActualizacionServidorPos.ReiniciarServicio()
                                                               ' Success here only means ReiniciarServicio returned
                                                               ' without throwing. The service itself comes back
                                                               ' later.
                                                               Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Reiniciando el servicio; vuelve a responder en ~30 s."})
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' Videos de ayuda
        app.MapGet("/api/ayuda/videos", Function() Results.Ok(CoberturaPos.VideosParaSesion()))

        ' Cobertura de formularios (API, GUI, WEB).
        app.MapGet("/api/sistema/cobertura", Function()
                                                 Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                 If neg IsNot Nothing Then Return neg
                                                 ' Requires sisModulos; the coverage data is returned
                                                 ' as CoberturaPos provides it.
                                                 Return Results.Ok(CoberturaPos.Obtener())
                                             End Function)

        ' Marca la cobertura de un formulario.
        app.MapPost("/api/sistema/cobertura/marcar", Function(dto As CoberturaMarcarRequestDTO)
                                                         Dim neg As IResult = PermisosApi.Denegado("sisModulos")
                                                         If neg IsNot Nothing Then Return neg
                                                         Try
                                                             ' Stores the three channel flags and the three
                                                             ' optional screen-size flags exactly as posted, with
                                                             ' no validation at this layer.
                                                             CoberturaPos.Marcar(dto.NombreFormulario, dto.TieneApi, dto.TieneGui, dto.TieneWeb, dto.Opt1024x768, dto.Opt1366x768, dto.Opt1920x1080)
                                                             ' Concatenating Nothing yields an empty string, so
                                                             ' an absent resolution flag logs as an empty value,
                                                             ' e.g. "opt1024=" when Opt1024x768 has no value.
                                                             Bitacora.RegistrarBitacora("COBERTURA_MARCAR", "sis_formularios", 0, dto.NombreFormulario & " api=" & dto.TieneApi & " gui=" & dto.TieneGui & " web=" & dto.TieneWeb & " opt1024=" & If(dto.Opt1024x768.HasValue, dto.Opt1024x768.Value.ToString(), Nothing) & " opt1366=" & If(dto.Opt1366x768.HasValue, dto.Opt1366x768.Value.ToString(), Nothing) & " opt1920=" & If(dto.Opt1920x1080.HasValue, dto.Opt1920x1080.Value.ToString(), Nothing))
                                                             Return Results.Ok()
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Los parametros generales de la empresa
        app.MapGet("/api/sistema/empresa-configuracion", Function()
                                                             Dim cfg = EmpresaConfigPos.ObtenerConfiguracion()
                                                             ' A missing configuration gives 404. Otherwise the
                                                             ' API key field is always blanked before
                                                             ' serialization, and the matching user name is
                                                             ' blanked too when the caller lacks
                                                             ' configuracionEmpresa.
                                                             If cfg Is Nothing Then Return Results.NotFound()
                                                             ' el secreto no va al cliente
                                                             cfg.FacturamaApiKey = ""
                                                             ' sin permiso de configuracion, tampoco el usuario de Facturama
                                                             If PermisosApi.Denegado("configuracionEmpresa") IsNot Nothing Then cfg.FacturamaUsuario = ""
                                                             Return Results.Ok(cfg)
                                                         End Function)
        app.MapPost("/api/sistema/empresa-configuracion/guardar", Function(req As EmpresaConfiguracionDTO)
                                                                      Dim neg As IResult = PermisosApi.Denegado("configuracionEmpresa")
                                                                      If neg IsNot Nothing Then Return neg
                                                                      ' Saves the posted configuration as received once
                                                                      ' the permission check passes. There is no
                                                                      ' validation here, and the reply is an empty 200.
                                                                      EmpresaConfigPos.GuardarConfiguracion(req)
                                                                      Return Results.Ok()
                                                                  End Function)

        ' Si el usuario tiene acceso al almacen
        app.MapGet("/api/sesion/usuario-tiene-acceso-almacen", Function(usuarioId As Integer, almacenId As Integer) Results.Ok(New With {.valor = Sesion.UsuarioTieneAccesoAlmacen(usuarioId, almacenId)}))

        ' Si la empresa permite vender sin existencia
        app.MapGet("/api/sistema/permite-vender-sin-existencia", Function(empresaId As Integer) Results.Ok(New With {.valor = SistemaBootstrap.PermiteVenderSinExistencia(empresaId)}))

        ' El limite de diferencia tolerado en el arqueo de caja
        app.MapGet("/api/sistema/limite-diferencia-caja", Function(empresaId As Integer) Results.Ok(New With {.valor = SistemaBootstrap.ObtenerLimiteDiferenciaCaja(empresaId)}))

    End Sub


End Module
End Namespace
