using System.Security.Cryptography.X509Certificates;
using System.Threading.RateLimiting;
using Microsoft.VisualBasic;
using Serilog;

namespace TELTAREL;

static class Program
{
    public static void Main(string[] args)
    {
        // El servidor siempre conecta a una base real con su propia configuración;
        // no debe depender de lo que haya quedado guardado en el escritorio.
        Conexion.ConfigurarComoServidor();
        // This must run after ConfigurarComoServidor, so the loaded connection settings are the
        // server's own.
        Conexion.CargarConfiguracionConexion();

        // .NET no incluye los code pages heredados (IBM850, windows-1252) salvo que se
        // registre System.Text.Encoding.CodePages; sin esto Encoding.GetEncoding(850)
        // y GetEncoding(1252) fallan en el host.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);

        // The content root is fixed to the executable folder. A system service does not start in
        // that folder, so relative files would otherwise be looked up elsewhere.
        WebApplicationBuilder builder = WebApplication.CreateBuilder(new WebApplicationOptions
        {
            Args = args,
            ContentRootPath = AppContext.BaseDirectory
        });

        if (OperatingSystem.IsWindows())
        {
            builder.Host.UseWindowsService(opcionesServicio =>
            {
                opcionesServicio.ServiceName = "TELTARELServer";
            });
        }
        else
        {
            // Correr como unidad systemd (equivalente al servicio de Windows).
            builder.Host.UseSystemd();
        }

        // The logger is built after the builder exists so it can read its Serilog settings from
        // the app configuration.
        Log.Logger = new LoggerConfiguration()
            .ReadFrom.Configuration(builder.Configuration)
            .CreateLogger();
        builder.Host.UseSerilog();

        // Que ningún arranque deje el equipo sin las tablas nuevas del sistema. Un fallo aquí
        // no debe tumbar el servidor.
        try
        {
            // If this fails, the error is logged and startup continues with the database as it is.
            SistemaBootstrap.AsegurarBase();
            // Sella la versión de la base con la de este build.
            VersionPos.SellarVersionBD();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Error preparando la base de datos");
        }

        Log.Information("TELTAREL.Server {Version} (release {Fecha}) iniciando", VersionPos.VersionMostrada, "2026-09-02");

        try
        {
            // Unlike the other startup steps, a failure here is rethrown and stops the server.
            var (aplicados, omitidos) = AdminSistemaPos.AplicarModulosLicenciados();
            Log.Information("Modulos aplicados: {Modulos}",
                aplicados.Count > 0 ? string.Join(", ", aplicados) : "(ninguno -- solo Sistema)");
            if (omitidos.Count > 0)
            {
                Log.Warning("Modulos omitidos: {Modulos}", string.Join(", ", omitidos));
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Error aplicando modulos licenciados");
            throw;
        }

        // Volcar al log los errores que quedaron guardados en la corrida anterior.
        SistemaBootstrap.ReportarErroresArranque();

        // Readopta las licencias del equipo; un fallo aquí sólo se registra.
        try
        {
            LicenciaPos.ReadoptarLicenciasDelEquipo();
        }
        catch (Exception ex)
        {
            Log.Warning(ex, "No se pudieron readoptar las licencias del equipo");
        }

        // Si no hay secciones Kestrel en la configuración, escucha en HTTP plano en
        // toda la LAN en el 5080 (http://0.0.0.0:5080).
        if (!builder.Configuration.GetSection("Kestrel:Endpoints").Exists())
        {
            // The default address is applied only when the configuration declares no Kestrel
            // endpoints at all. It goes as a Kestrel listener: the HTTPS one below would set
            // aside an address given by UseUrls.
            builder.WebHost.ConfigureKestrel(opcionesKestrel => opcionesKestrel.ListenAnyIP(5080));
        }

        // HTTPS en el puerto HTTPS efectivo para la página móvil.
        // El escaneo de QR con la cámara del celular exige contexto seguro: con HTTPS lo da
        // cualquier URL de la LAN. El HTTP del 5080 sigue intacto para el escritorio.
        try
        {
            // A certificate failure only disables HTTPS. The server still starts.
            X509Certificate2 certificadoLan = CertificadoLan.ObtenerOCrear(Path.Combine(AppContext.BaseDirectory, "certificados"));
            builder.WebHost.ConfigureKestrel(opcionesKestrel =>
            {
                // The port is read again inside the callback because the callback runs later, when
                // Kestrel is configured.
                int puertoHttps = CertificadoLan.PuertoHttpsEfectivo();
                opcionesKestrel.ListenAnyIP(puertoHttps, escucha => escucha.UseHttps(certificadoLan));
            });
            Log.Information("Pagina movil por HTTPS en https://<ip>:{Puerto}/inventario/  (IPs: {Ips})",
                CertificadoLan.PuertoHttpsEfectivo(),
                string.Join(", ", CertificadoLan.DireccionesLocales().Select(i => i.ToString())));
        }
        catch (Exception ex)
        {
            Log.Error(ex, "No se pudo habilitar HTTPS; la lectura de QR por camara no funcionara desde el celular");
        }

        // --- LIMITE DE INTENTOS DE LOGIN (anti fuerza bruta) ---------------------------------
        // Política "auth": se permiten 5 intentos por IP por minuto; el 6to devuelve 429.
        builder.Services.AddRateLimiter(options =>
        {
            options.RejectionStatusCode = StatusCodes.Status429TooManyRequests;
            // The policy applies only to endpoints that opt in to "auth". Each remote IP gets its
            // own one-minute window. All requests with an unknown address share the single
            // "desconocido" bucket.
            options.AddPolicy("auth", httpContext =>
            {
                string clave = httpContext.Connection.RemoteIpAddress?.ToString() ?? "desconocido";
                // With QueueLimit = 0, extra requests are not held back. They are rejected with
                // 429 at once.
                return RateLimitPartition.GetFixedWindowLimiter(clave, _ => new FixedWindowRateLimiterOptions
                {
                    Window = TimeSpan.FromMinutes(1),
                    PermitLimit = 5,
                    QueueLimit = 0
                });
            });
        });

        // Respaldo automático a la nube: corre en segundo plano.
        builder.Services.AddHostedService<RespaldoNubeBackgroundService>();

        // Sincronización de empresas enlazadas.
        builder.Services.AddHostedService<SincronizacionBackgroundService>();

        // Cierre automático de caja.
        builder.Services.AddHostedService<AutoCierreCajaBackgroundService>();

        // WhatsApp: avisos en cola y seguimiento de estados de entrega.
        builder.Services.AddHostedService<WhatsAppBackgroundService>();

        WebApplication app = builder.Build();

        // UseDefaultFiles must come before UseStaticFiles. It only rewrites "/" to the default
        // page, and the static file middleware then serves it.
        app.UseDefaultFiles();

        // En sitios estáticos, el navegador suele quedarse con la copia de las páginas
        // .html en caché aunque el servidor ya tenga una versión nueva. Esto exige
        // revalidar siempre, sin forzar la descarga completa cuando el archivo no cambió.
        app.UseStaticFiles(new StaticFileOptions
        {
            OnPrepareResponse = ctx =>
            {
                // Only .html files get the no-cache header. Other static files keep the normal
                // caching.
                if (ctx.File.Name.EndsWith(".html", StringComparison.OrdinalIgnoreCase))
                {
                    ctx.Context.Response.Headers["Cache-Control"] = "no-cache, must-revalidate";
                }
            }
        });

        // Request logging is registered after the static files, so files answered by that
        // middleware are not logged.
        app.UseSerilogRequestLogging(opcionesLog =>
        {
            // El health check se invoca seguido y no aporta nada al log: entra sólo como Debug.
            // Las respuestas 4xx/5xx y las excepciones se registran como Error.
            opcionesLog.GetLevel = (ctx, elapsed, ex) => ex != null || ctx.Response.StatusCode >= 400
                ? Serilog.Events.LogEventLevel.Error
                : ctx.Request.Path.StartsWithSegments("/api/sistema/salud")
                    ? Serilog.Events.LogEventLevel.Debug
                    : Serilog.Events.LogEventLevel.Information;
        });

        // This runs before the session middleware, so a rejected login attempt gets 429 without
        // reaching the session check.
        app.UseRateLimiter();

        // Toda petición API (salvo login y endpoints públicos) exige Bearer.
        app.UseMiddleware<SesionMiddleware>();

        // Every group is mapped after the middleware, so every route passes through the session
        // check.
        SesionEndpoints.Mapear(app);
        DocumentosEndpoints.Mapear(app);
        CajaEndpoints.Mapear(app);
        ArqueosEndpoints.Mapear(app);
        EnlacesEmpresaEndpoints.Mapear(app);
        SincronizacionEndpoints.Mapear(app);
        CobroTerminalEndpoints.Mapear(app);
        InventarioEndpoints.Mapear(app);
        ComprasEndpoints.Mapear(app);
        CxCCxPEndpoints.Mapear(app);
        TesoreriaGastosEndpoints.Mapear(app);
        BancosTerminalesEndpoints.Mapear(app);
        ProduccionEndpoints.Mapear(app);
        MaquilaEndpoints.Mapear(app);
        LogisticaEndpoints.Mapear(app);
        CatalogosAutorizacionesEndpoints.Mapear(app);
        TraspasosEndpoints.Mapear(app);
        DevolucionesEndpoints.Mapear(app);
        InventarioFisicoReportesEndpoints.Mapear(app);
        FacturacionEndpoints.Mapear(app);
        CatalogoGenericoEndpoints.Mapear(app);
        BusquedaEndpoints.Mapear(app);
        PerfilesEndpoints.Mapear(app);
        PreciosEndpoints.Mapear(app);
        KitsEndpoints.Mapear(app);
        PromocionesEndpoints.Mapear(app);
        AuditoriaEndpoints.Mapear(app);
        ArticulosEndpoints.Mapear(app);
        ClientesEndpoints.Mapear(app);
        ProveedoresEndpoints.Mapear(app);
        EmpresasEndpoints.Mapear(app);
        FoliosEndpoints.Mapear(app);
        ReportesEndpoints.Mapear(app);
        HistorialVentasEndpoints.Mapear(app);
        TiposDocumentoEndpoints.Mapear(app);
        UsuariosAdminEndpoints.Mapear(app);
        SolicitudesAutorizacionEndpoints.Mapear(app);
        AdminSistemaEndpoints.Mapear(app);
        RespaldoNubeEndpoints.Mapear(app);
        ImportacionesEndpoints.Mapear(app);
        ImportacionChecadorEndpoints.Mapear(app);
        ConstanciaFiscalEndpoints.Mapear(app);
        TicketEndpoints.Mapear(app);
        BasculaEndpoints.Mapear(app);
        CacheImagenesEndpoints.Mapear(app);
        CatalogosSatEndpoints.Mapear(app);
        NominaEndpoints.Mapear(app);
        RhEndpoints.Mapear(app);
        RhReclutamientoEndpoints.Mapear(app);
        ChecadoresEndpoints.Mapear(app);
        WhatsAppEndpoints.Mapear(app);
        WhatsAppWebhookEndpoints.Mapear(app);

        try
        {
            // Run blocks until the host stops.
            app.Run();
        }
        catch (Exception ex)
        {
            Log.Fatal(ex, "El servidor se detuvo por un error no controlado");
            // The exception is rethrown after logging, so the service manager sees the process
            // fail.
            throw;
        }
        finally
        {
            // Flushes any buffered log events before the process exits, including on a fatal
            // error.
            Log.CloseAndFlush();
        }
    }
}
