Imports TELTAREL.ImportadorChecador
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.RateLimiting
Imports Microsoft.AspNetCore.StaticFiles
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Serilog
Imports Serilog.AspNetCore
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.RateLimiting

Namespace TELTAREL
Module Program
    Sub Main(args As String())
        ' Utilerias de tokens (--generar-token / --listar-tokens /
        ' --revocar-token): se atienden y se sale sin levantar el servidor.
        If args.Contains("--generar-token", StringComparer.OrdinalIgnoreCase) Then
            ' An empty or missing value falls back to the "automatizacion" label. Only one token
            ' command runs per start, checked in this order: generate, revoke, list.
            Dim etiqueta As String = ValorArg(args, "--generar-token")
            If etiqueta = "" Then etiqueta = "automatizacion"
            Dim token As String = ApiTokenServidor.Generar(etiqueta)
            Console.WriteLine("TOKEN (guardalo, no se vuelve a mostrar): " & token)
            Console.WriteLine("Etiqueta: " & etiqueta & "   Archivo: " & ApiTokenServidor.Archivo)
            Return
        End If
        If args.Contains("--revocar-token", StringComparer.OrdinalIgnoreCase) Then
            ' With no value after the flag, tokenId is "" and the "not found" message is printed.
            Dim tokenId As String = ValorArg(args, "--revocar-token")
            Console.WriteLine(If(ApiTokenServidor.Revocar(tokenId), "Revocado: " & tokenId,
                                 "No se encontro un token vigente con id " & tokenId))
            Return
        End If
        If args.Contains("--listar-tokens", StringComparer.OrdinalIgnoreCase) Then
            For Each tk In ApiTokenServidor.Listar()
                ' {1,-20} pads the label to 20 characters, left aligned, and {2:u} prints the
                ' creation time in universal sortable form.
                Console.WriteLine(String.Format("{0}  {1,-20} creado {2:u}  ultimo uso {3}  {4}",
                    tk.Id, tk.Etiqueta, tk.CreadoEn,
                    If(tk.UltimoUsoEn.HasValue, tk.UltimoUsoEn.Value.ToString("u") & " desde " & tk.UltimoUsoIp, "nunca"),
                    If(tk.RevocadoEn.HasValue, "REVOCADO", "vigente")))
            Next
            Return
        End If

        ' The token commands above return before this point, so they run without the connection
        ' setup, Serilog or the database steps below.
        Conexion.ConfigurarComoServidor()
        Conexion.CargarConfiguracionConexion()

        ' Esquema de la empresa con que arranca (--esquema).
        Dim empresa As String = ValorArg(args, "--esquema")
        ' Assigned after the connection configuration is loaded, so the command-line schema is
        ' what every later step uses.
        If empresa <> "" Then Conexion.EsquemaEmpresa = empresa

        ' --- Codificaciones OEM de Windows (CP437, CP850, CP858...) ---
        ' .NET trae solo el set basico de codificaciones (UTF-8, ASCII,
        ' ISO-8859-1, UTF-16); sin este registro un reporte OEM se leeria con
        ' los acentos corruptos. El paquete System.Text.Encoding.CodePages
        ' habilita aqui el resto de las paginas de codigos.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        ' --- Carpeta wwwroot FISICA antes de subir ---
        ' Es la carpeta del disco junto al ejecutable que alimenta los archivos
        ' estaticos (UseStaticFiles de abajo).
        Try
            ' Created before CreateBuilder because the web root is resolved when the builder is
            ' made. If wwwroot does not exist then, static files have nothing to serve. Errors are
            ' ignored so startup continues.
            IO.Directory.CreateDirectory(IO.Path.Combine(AppContext.BaseDirectory, "wwwroot"))
        Catch
        End Try

        Dim opcionesApp As New WebApplicationOptions With {
            .Args = args,
            .ContentRootPath = AppContext.BaseDirectory
        }

        ' --- Pool de hilos amplio ---
        ' El cliente abre muchas conexiones a la vez; con un minimo alto de
        ' hilos las primeras peticiones del arranque se despachan de inmediato.
        ' El maximo queda libre (no se acota con SetMaxThreads).
        ThreadPool.SetMinThreads(Math.Max(64, Environment.ProcessorCount * 16), 64)

        Dim builder = WebApplication.CreateBuilder(opcionesApp)

        ' --- Servicio de Windows / Linux ---
        ' En Windows corre como servicio del SCM; fuera de Windows se integra
        ' con systemd.
        If OperatingSystem.IsWindows() Then
            builder.Host.UseWindowsService(Sub(opcionesServicio)
                                               opcionesServicio.ServiceName = "TELTARELServer"
                                           End Sub)
        Else
            builder.Host.UseSystemd()
        End If

        ' --- Serilog: monitoreo en vivo y bitacora permanente ---
        ' La configuracion de niveles y destinos se lee del appsettings
        ' (seccion "Serilog"). UseSerilog() sustituye al logger de .NET.
        Log.Logger = New LoggerConfiguration().ReadFrom.Configuration(builder.Configuration).CreateLogger()
        builder.Host.UseSerilog()

        ' --- Preparar la base ---
        ' Asegura la base y sella la version del sistema. Si falla, el error
        ' queda en la bitacora y se recuerda para --preparar-base.
        Dim errorBaseArranque As Exception = Nothing
        Try
            SistemaBootstrap.AsegurarBase()
            VersionPos.SellarVersionBD()
        Catch ex As Exception
            ' The failure is kept, not rethrown: a normal start continues, and only
            ' --preparar-base turns it into exit code 1.
            errorBaseArranque = ex
            Log.Error(ex, "Error preparando la base de datos")
        End Try

        ' --- Licencia del panel: se asegura ANTES que cualquier servicio ---
        LlavePanel.Asegurar()

        Log.Information("TELTAREL.Server {Version} (release {Fecha}) iniciando", VersionPos.VersionMostrada, "2026-12-08")

        ' Aplica los modulos licenciados (crea los esquemas de negocio).
        Try
            ' Item1 lists the modules that were applied and Item2 the ones that were skipped.
            Dim modulos = AdminSistemaPos.AplicarModulosLicenciados()
            Log.Information("Modulos aplicados: {Modulos}",
                If(modulos.Item1.Count > 0, String.Join(", ", modulos.Item1), "(ninguno -- solo Sistema)"))
            If modulos.Item2.Count > 0 Then
                Log.Warning("Modulos omitidos: {Modulos}", String.Join(", ", modulos.Item2))
            End If
        Catch ex As Exception
            Log.Error(ex, "Error aplicando modulos licenciados")
            ' Sin modulos no se sirve codigo nuevo sobre un esquema que no
            ' quedo migrado del todo: se corta el arranque aqui mismo.
            Throw
        End Try
        SistemaBootstrap.ReportarErroresArranque()

        ' VERIFICACION DE ACTUALIZACION: si el equipo guardo un recado al
        ' pedir la actualizacion y el servidor levanto, se confirma aqui y se
        ' registra en la bitacora.
        Try
            ' Every failure in this block is swallowed, so the confirmation can never stop
            ' startup.
            Dim verificada = ActualizacionVerificadaPos.ConfirmarArranque()
            If verificada IsNot Nothing Then
                Console.WriteLine("Actualizacion VERIFICADA: de la " & verificada.Desde & " a la 3.760, y el servidor levanto.")
                Try
                    Bitacora.RegistrarBitacora("ACTUALIZACION_VERIFICADA", "sistema", 0,
                        "De " & verificada.Desde & " a 3.760; el servidor levanto " & CInt((Date.Now - verificada.Iniciada).TotalSeconds) & " s despues de pedirla.")
                Catch
                End Try
            End If
        Catch
        End Try

        ' Readopcion de las licencias que el equipo guardo previamente.
        Try
            LicenciaPos.ReadoptarLicenciasDelEquipo()
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron readoptar las licencias del equipo")
        End Try

        ' Runs after modules and licences are applied but before any hosted service is registered.
        ' Environment.Exit skips the Finally at the end of Main, so the log is flushed by hand
        ' before each exit.
        If args.Contains("--preparar-base", StringComparer.OrdinalIgnoreCase) Then
            If errorBaseArranque IsNot Nothing Then
                Console.WriteLine("LA BASE NO QUEDO: " & errorBaseArranque.Message)
                Log.CloseAndFlush()
                Environment.Exit(1)
            End If

            ' Pone al dia las demas empresas de la instalacion y, si se pidio,
            ' fija la identidad de la empresa nueva; no se levanta el servicio.
            For Each mensaje In SistemaBootstrap.ActualizarOtrasEmpresasDeLaInstalacion()
                ' Item1 True marks a failure message.
                If mensaje.Item1 Then
                    Log.Error("{Mensaje}", mensaje.Item2)
                Else
                    Log.Information("{Mensaje}", mensaje.Item2)
                End If
                Console.WriteLine(If(mensaje.Item1, "AVISO: ", "") & mensaje.Item2)
            Next
            Dim razon As String = ValorArg(args, "--razon")
            ' Identity is set only when both --esquema and --razon are given. --rfc and --codigo
            ' arrive as "" when absent.
            If empresa <> "" AndAlso razon <> "" Then
                Try
                    SistemaBootstrap.FijarIdentidadEmpresa(empresa, razon,
                        ValorArg(args, "--rfc"), ValorArg(args, "--codigo"))
                    Console.WriteLine("IDENTIDAD PUESTA: " & razon)
                Catch ex As Exception
                    Log.Warning(ex, "No se pudo fijar la identidad de la empresa nueva")
                    Console.WriteLine("AVISO: no se fijo la identidad: " & ex.Message)
                End Try
            End If
            Log.Information("--preparar-base: base {Base} esquema {Esquema} lista; no se levanta el servicio",
                Conexion.BaseDatos, Conexion.EsquemaEmpresa)
            Console.WriteLine($"BASE LISTA: {Conexion.BaseDatos} / {Conexion.EsquemaEmpresa}")
            Log.CloseAndFlush()
            Environment.Exit(0)
        End If
        If args.Contains("--corregir-compras-importadas", StringComparer.OrdinalIgnoreCase) Then
            Try
                ' The second correction runs only if the first one returns. If either throws, the
                ' process exits with 1.
                Console.WriteLine(CostoVentasImportadasPos.CorregirImportadas(0))
                Console.WriteLine(CorreccionUnidadCompraPos.CorregirImportados(0))
                Log.CloseAndFlush()
                Environment.Exit(0)
            Catch ex As Exception
                Console.WriteLine("NO SE CORRIGIO: " & ex.Message)
                Log.CloseAndFlush()
                Environment.Exit(1)
            End Try
        End If

        ' Sin configuracion de endpoints (appsettings / Kestrel:Endpoints) se
        ' amarra a :5080 en todas las interfaces, en HTTP plano, para que sea
        ' accesible por la red local (otras PCs, celular). Va como escucha de Kestrel:
        ' las del HTTPS y el 80 de abajo harian a un lado una direccion de UseUrls.
        If Not builder.Configuration.GetSection("Kestrel:Endpoints").Exists() Then
            builder.WebHost.ConfigureKestrel(Sub(opcionesKestrel) opcionesKestrel.ListenAnyIP(5080))
        End If

        ' --- HTTPS local con certificado autofirmado ---
        ' El certificado se crea automatico en la carpeta certificados junto al
        ' ejecutable. Si algo falla aqui el servidor sigue de pie solo en HTTP
        ' y solo se pierde la lectura de QR por camara desde el celular.
        Try
            ' If creating or loading the certificate throws, no HTTPS listener is configured and
            ' startup continues in HTTP.
            Dim certificadoLocal = CertificadoLan.ObtenerOCrear(IO.Path.Combine(AppContext.BaseDirectory, "certificados"))
            builder.WebHost.ConfigureKestrel(Sub(opcionesKestrel)
                                                 opcionesKestrel.ListenAnyIP(CertificadoLan.PuertoHttpsEfectivo(),
                                                                             Sub(escucha) escucha.UseHttps(certificadoLocal))
                                             End Sub)
            ' Se muestran las direcciones para anotarlas y entrar desde el celular.
            Log.Information("Pagina movil por HTTPS en https://<ip>:{Puerto}/inventario/  (IPs: {Ips})",
                CertificadoLan.PuertoHttpsEfectivo(),
                String.Join(", ", CertificadoLan.DireccionesLocales().Select(Function(i) i.ToString())))
        Catch ex As Exception
            Log.Error(ex, "No se pudo habilitar HTTPS; la lectura de QR por camara no funcionara desde el celular")
        End Try

        ' --- Puerto 80 ---
        ' Si la configuracion no lo usa ya y esta libre, tambien se escucha en
        ' el 80 para entrar sin escribir puerto.
        Dim urlBase As String = If(builder.Configuration("Kestrel:Endpoints:Http:Url"), "")
        If Not urlBase.Contains(":80/") AndAlso Not urlBase.EndsWith(":80") Then
            If PuertoLibre(80) Then
                builder.WebHost.ConfigureKestrel(Sub(opcionesKestrel)
                                                     opcionesKestrel.ListenAnyIP(80)
                                                 End Sub)
                Log.Information("Tambien en el puerto 80: http://<ip>/ sin escribir puerto")
            Else
                Log.Warning("El puerto 80 esta ocupado (o no hay permiso para usarlo): el sistema sigue solo en el 5080")
            End If
        End If

        ' --- Rate limiting ---
        ' Politica "auth" por IP: tras cinco intentos en un minuto se rechaza
        ' con HTTP 429 hasta que la ventana se libere.
        builder.Services.AddRateLimiter(Sub(options)
                                            ' 429 replaces the limiter's default rejection code of
                                            ' 503.
                                            options.RejectionStatusCode = 429
                                            options.AddPolicy("auth",
                                                Function(httpContext) RateLimitPartition.GetFixedWindowLimiter(
                                                    If(httpContext.Connection.RemoteIpAddress?.ToString(), "desconocido"),
                                                    Function(clave) New FixedWindowRateLimiterOptions With {
                                                        .Window = TimeSpan.FromMinutes(1),
                                                        .PermitLimit = 5,
                                                        .QueueLimit = 0}))
                                        End Sub)

        ' --- Servicios en segundo plano ---
        builder.Services.AddHostedService(Of RespaldoNubeBackgroundService)()
        builder.Services.AddHostedService(Of SincronizacionBackgroundService)()
        builder.Services.AddHostedService(Of AutoCierreCajaBackgroundService)()
        builder.Services.AddHostedService(Of VideoVigilanciaBackgroundService)()
        builder.Services.AddHostedService(Of WhatsAppBackgroundService)()
        builder.Services.AddHostedService(Of TelegramBackgroundService)()
        builder.Services.AddHostedService(Of LicenciaBackgroundService)()
        ' Escucha por LISTEN/NOTIFY de la base los avisos de cambio de catalogo.
        builder.Services.AddHostedService(Of CambiosEnBaseListener)()
        builder.Services.AddHostedService(Of AvisoCatalogoASitiosService)()
        builder.Services.AddHostedService(Of TimbresBackgroundService)()
        builder.Services.AddHostedService(Of HermanasDepositosBackgroundService)()
        builder.Services.AddHostedService(Of ReordenAutoBackgroundService)()

        ' The hosted services registered above start during app.Run, before ApplicationStarted
        ' fires.
        Dim app = builder.Build()

        ' --- Archivos estaticos ---
        ' La raiz (/) sirve index.html automatico; cualquier otro archivo se
        ' entrega por su nombre.
        app.UseDefaultFiles()

        ' Las paginas y los scripts principales de la app se entregan con
        ' no-cache para que el navegador revalide y tome los cambios de
        ' inmediato; el resto (iconos, etc.) conserva su cache normal.
        app.UseStaticFiles(New StaticFileOptions With {
            .OnPrepareResponse = Sub(ctx)
                                     ' Files are matched by name only, so a file with one of these
                                     ' names in any folder also gets no-cache.
                                     If ctx.File.Name.EndsWith(".html", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("contingencia.js", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("red.js", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("app.css", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("shell.js", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("menu.js", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("comun.js", StringComparison.OrdinalIgnoreCase) OrElse
                                        ctx.File.Name.Equals("sw.js", StringComparison.OrdinalIgnoreCase) Then
                                         ctx.Context.Response.Headers("Cache-Control") = "no-cache, must-revalidate"
                                     End If
                                 End Sub})

        ' --- Bitacora de peticiones ---
        ' Todas las peticiones quedan registradas con su metodo, ruta, codigo
        ' de respuesta y tiempo. Los errores (excepcion o codigo >= 400) van a
        ' Error; las consultas constantes (salud del sistema y el sondeo del
        ' checador) bajan a Debug; el resto queda en Information.
        app.UseSerilogRequestLogging(Sub(opcionesLog)
                                         opcionesLog.GetLevel = Function(ctx, elapsed, ex)
                                                                    ' The error test runs before the path test, so a
                                                                    ' failing health check or checador poll is still
                                                                    ' logged at Error, not Debug.
                                                                    If ex IsNot Nothing OrElse ctx.Response.StatusCode >= 400 Then Return Events.LogEventLevel.Error
                                                                    ' StartsWithSegments matches "/api/sistema/salud"
                                                                    ' and its sub-paths, but not a path like
                                                                    ' "/api/sistema/saludable".
                                                                    If ctx.Request.Path.StartsWithSegments("/api/sistema/salud") OrElse
                                                                       ctx.Request.Path.StartsWithSegments("/iclock/getrequest") Then Return Events.LogEventLevel.Debug
                                                                    Return Events.LogEventLevel.Information
                                                                End Function
                                     End Sub)

        ' Middleware de rate limiting (activa la politica "auth" sobre los endpoints
        ' decorados con .RequireRateLimiting("auth")).
        app.UseRateLimiter()

        ' Placed before the middlewares and endpoints so WebSocket upgrade requests are recognized
        ' by the time they reach them.
        app.UseWebSockets()

        ' Se pone despues de los archivos estaticos a proposito.
        app.UseMiddleware(Of SesionMiddleware)()
        ' These run in the order registered. Requests answered by UseStaticFiles above never reach
        ' any of them.
        app.UseMiddleware(Of LicenciaMiddleware)()
        app.UseMiddleware(Of AlcanceMiddleware)()
        app.UseMiddleware(Of IntentoMiddleware)()
        app.UseMiddleware(Of ReenvioSitioMiddleware)()
        SesionEndpoints.Mapear(app)
        DocumentosEndpoints.Mapear(app)
        CajaEndpoints.Mapear(app)
        CorreccionCorteEndpoints.Mapear(app)
        SurtidoresEndpoints.Mapear(app)
        CandadosEndpoints.Mapear(app)
        ArqueosEndpoints.Mapear(app)
        EnlacesEmpresaEndpoints.Mapear(app)
        HermanasEndpoints.Mapear(app)
        VideoEndpoints.Mapear(app)
        CasillasInicialesEndpoints.Mapear(app)
        MiPasswordEndpoints.Mapear(app)
        SoporteRemotoEndpoints.Mapear(app)
        ColumnasUsuarioEndpoints.Mapear(app)
        ExportarEndpoints.Mapear(app)
        AccesosUsuarioEndpoints.Mapear(app)
        TicketsAbiertosEndpoints.Mapear(app)
        BorradoresEndpoints.Mapear(app)
        RedondeoEndpoints.Mapear(app)
        SincronizacionEndpoints.Mapear(app)
        KeplerEndpoints.Mapear(app)
        CobroTerminalEndpoints.Mapear(app)
        InventarioEndpoints.Mapear(app)
        ComprasEndpoints.Mapear(app)
        CxCCxPEndpoints.Mapear(app)
        TesoreriaGastosEndpoints.Mapear(app)
        BancosTerminalesEndpoints.Mapear(app)
        ProduccionEndpoints.Mapear(app)
        MaquilaEndpoints.Mapear(app)
        LogisticaEndpoints.Mapear(app)
        CatalogosAutorizacionesEndpoints.Mapear(app)
        TraspasosEndpoints.Mapear(app)
        DevolucionesEndpoints.Mapear(app)
        OrdenesDocumentoEndpoints.Mapear(app)
        InventarioFisicoReportesEndpoints.Mapear(app)
        FacturacionEndpoints.Mapear(app)
        RetencionesEndpoints.Mapear(app)
        DescargaSatEndpoints.Mapear(app)
        TimbresEndpoints.Mapear(app)
        CatalogoGenericoEndpoints.Mapear(app)
        BusquedaEndpoints.Mapear(app)
        PerfilesEndpoints.Mapear(app)
        PreciosEndpoints.Mapear(app)
        PreciosDocumentoEndpoints.Mapear(app)
        PreciosCambiosEndpoints.Mapear(app)
        KitsEndpoints.Mapear(app)
        PromocionesEndpoints.Mapear(app)
        AuditoriaEndpoints.Mapear(app)
        ArticulosEndpoints.Mapear(app)
        ClientesEndpoints.Mapear(app)
        ProveedoresEndpoints.Mapear(app)
        CodigosEndpoints.Mapear(app)
        EmpresasEndpoints.Mapear(app)
        FoliosEndpoints.Mapear(app)
        ReportesEndpoints.Mapear(app)
        PlantillasTicketEndpoints.Mapear(app)
        FormatosEndpoints.Mapear(app)
        HistorialVentasEndpoints.Mapear(app)
        TiposDocumentoEndpoints.Mapear(app)
        UsuariosAdminEndpoints.Mapear(app)
        SolicitudesAutorizacionEndpoints.Mapear(app)
        AdminSistemaEndpoints.Mapear(app)
        RespaldoNubeEndpoints.Mapear(app)
        ImportacionesEndpoints.Mapear(app)
        ImportacionChecadorEndpoints.Mapear(app)
        ImportacionAbaEndpoints.Mapear(app)
        ConstanciaFiscalEndpoints.Mapear(app)
        TicketEndpoints.Mapear(app)
        BasculaEndpoints.Mapear(app)
        TurnosEndpoints.Mapear(app)
        TurnosPublicidadEndpoints.Mapear(app)
        CacheImagenesEndpoints.Mapear(app)
        CatalogosSatEndpoints.Mapear(app)
        NominaEndpoints.Mapear(app)
        RhEndpoints.Mapear(app)
        RhReclutamientoEndpoints.Mapear(app)
        ChecadoresEndpoints.Mapear(app)
        AdmsEndpoints.Mapear(app)
        WhatsAppEndpoints.Mapear(app)
        TelegramEndpoints.Mapear(app)
        CorreoEndpoints.Mapear(app)
        TableroEndpoints.Mapear(app)
        CronogramaEndpoints.Mapear(app)
        PagosProgramadosEndpoints.Mapear(app)
        MetasPagoEndpoints.Mapear(app)
        CajaPruebaEndpoints.Mapear(app)
        ProyectosEndpoints.Mapear(app)
        JuntaProveedorEndpoints.Mapear(app)
        ContingenciaEndpoints.Mapear(app)
        ApiTokensEndpoints.Mapear(app)
        ' Webhook de WhatsApp Business (verificacion GET y estados por POST).
        WhatsAppWebhookEndpoints.Mapear(app)

        CartaPorteEndpoints.Mapear(app)
        CancelacionFiscalEndpoints.Mapear(app)
        CultivoAgricolaEndpoints.Mapear(app)
        CatalogosAgricolaEndpoints.Mapear(app)
        ConfiguracionAgricolaEndpoints.Mapear(app)
        AjustesAgricolaEndpoints.Mapear(app)
        LotesAgricolaEndpoints.Mapear(app)
        RemisionesAgricolaEndpoints.Mapear(app)
        LiquidacionesAgricolaEndpoints.Mapear(app)
        GastosCicloAgricolaEndpoints.Mapear(app)
        ManoObraAgricolaEndpoints.Mapear(app)
        EstadisticasAgricolaEndpoints.Mapear(app)

        ' Al terminar de arrancar: pone al dia las demas empresas y las guardas
        ' de la instalacion en segundo plano, y anota la URL HTTP local.
        app.Lifetime.ApplicationStarted.Register(Sub()
                                                      ' Runs on the thread pool so the ApplicationStarted
                                                      ' callback returns at once. Each step catches its
                                                      ' own exceptions, so a failure is logged rather than
                                                      ' lost with the task.
                                                      Task.Run(Sub()
                                                                   Try
                                                                       For Each resultado In SistemaBootstrap.ActualizarOtrasEmpresasDeLaInstalacion()
                                                                           If resultado.Item1 Then Log.Error("{Mensaje}", resultado.Item2) Else Log.Information("{Mensaje}", resultado.Item2)
                                                                       Next
                                                                   Catch ex As Exception
                                                                       Log.Error(ex, "Error actualizando las demas empresas de la instalacion")
                                                                   End Try
                                                                   Try
                                                                       Log.Information("{Mensaje}", ReenvioSitioPos.AsegurarGuardasDeLaInstalacion())
                                                                   Catch ex As Exception
                                                                       Log.Error(ex, "Error poniendo la guarda de las replicas")
                                                                   End Try
                                                               End Sub)
                                                      ' URL HTTP local (127.0.0.1) con el puerto en que quedo escuchando.
                                                      Try
                                                          Dim urlHttp = app.Urls.FirstOrDefault(Function(u) u.StartsWith("http://", StringComparison.OrdinalIgnoreCase))
                                                          If urlHttp IsNot Nothing Then
                                                              Dim puertoLocal = (New Uri(urlHttp.Replace("://0.0.0.0", "://127.0.0.1").Replace("://[::]", "://127.0.0.1").Replace("://+", "://127.0.0.1").Replace("://*", "://127.0.0.1"))).Port
                                                              ReenvioSitioPos.UrlLocal = "http://127.0.0.1:" & puertoLocal
                                                          End If
                                                      Catch : End Try
                                                  End Sub)

        ' Si el central renumera las cajas, la bascula se realinea con su caja.
        SincronizacionRealineacion.AlRenumerarCajas = Sub(mapa)
                                                          Dim cfgB = BasculaServerPos.LeerConfiguracion()
                                                          Dim nuevaCaja As Long
                                                          ' Only a scale already tied to a positive caja id
                                                          ' that appears in the renumbering map is touched.
                                                          If cfgB.CajaId > 0 AndAlso mapa.TryGetValue(CLng(cfgB.CajaId), nuevaCaja) Then
                                                              Log.Information("Bascula: la caja {Viejo} ahora es la {Nuevo} (realineada con el central)", cfgB.CajaId, nuevaCaja)
                                                              ' CInt throws OverflowException for a new id above
                                                              ' Integer.MaxValue, and the configuration is then
                                                              ' not saved.
                                                              cfgB.CajaId = CInt(nuevaCaja)
                                                              BasculaServerPos.GuardarConfiguracion(cfgB)
                                                          End If
                                                      End Sub

        Try
            ' Blocks until shutdown. The Finally flushes Serilog whether the server stops normally
            ' or with an error.
            app.Run()
        Catch ex As Exception
            Log.Fatal(ex, "El servidor se detuvo por un error no controlado")
            Throw
        Finally
            Log.CloseAndFlush()
        End Try
    End Sub

    ' Valor del argumento que sigue a una bandera (--esquema X, --razon X...),
    ' vacio si la bandera no viene.
    Private Function ValorArg(args As String(), flag As String) As String
        ' Stops one short of the last argument, so a flag given last returns "" instead of reading
        ' past the array. Only the first match counts, and the value is trimmed. For example,
        ' {"--esquema", " x "} gives "x", and {"--esquema"} gives "".
        For i = 0 To args.Length - 2
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then Return args(i + 1).Trim()
        Next
        Return ""
    End Function

    ' Prueba real de que un puerto de escucha esta libre: intenta tomarlo, sin
    ' forzar nada si ya esta ocupado.
    Private Function PuertoLibre(puerto As Integer) As Boolean
        Try
            ' IPv6Any with DualMode also covers IPv4, so the port counts as busy if it is held on
            ' either family. Any exception, including a missing permission for port 80, gives
            ' False. The listener is stopped at once so the port is free again for Kestrel.
            Dim prueba As New TcpListener(Net.IPAddress.IPv6Any, puerto)
            prueba.Server.DualMode = True
            prueba.Start()
            prueba.Stop()
            Return True
        Catch
            Return False
        End Try
    End Function

End Module
End Namespace
