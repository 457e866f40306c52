// Toda petición API (salvo login y endpoints públicos) debe traer "Authorization: Bearer <token>".
// El token resuelve quién está conectado y se guarda en Sesion.Actual durante la petición.
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace TELTAREL;

/// <summary>
/// Runs before every endpoint. Any request without a resolved session is answered with 401 here
/// unless its route is public.
/// </summary>
public class SesionMiddleware
{
    private readonly RequestDelegate _siguiente;

    /// <summary>Rutas que NO exigen sesión (login, salud, mantenimiento de sesión).</summary>
    private static readonly HashSet<string> RutasPublicasExactas = new()
    {
        "POST /api/sesion/login",
        "POST /api/sesion/autorizar-supervisor",
        // Información pública de la versión del servidor (mostrada en el login del escritorio).
        "GET /api/sistema/about",
        // Health check (modo servidor): cualquiera puede mirarlo, p.ej. un balanceador o monitoreo.
        "GET /api/sistema/salud",
        // Webhook de WhatsApp: los mensajes llegan sin Bearer. El GET es la verificación
        // del webhook y el POST los mensajes entrantes.
        "GET /api/whatsapp/webhook",
        "POST /api/whatsapp/webhook"
    };

    /// <summary>
    /// The patterns are anchored with ^ and $, so a longer or nested path does not match. Each one
    /// applies only to its own HTTP method.
    /// </summary>
    private static readonly List<(string metodo, Regex patron)> PatronesPublicos = new()
    {
        // Validar clave de un solo uso (la usa el escritorio ANTES de loguear; sin Bearer).
        ("GET", new Regex(@"^/api/claves-autorizacion/validar/[^/]+$")),
        // El equipo que pidió la autorización consulta su propia solicitud (sin Bearer; va por ID).
        ("GET", new Regex(@"^/api/solicitudes-autorizacion/\d+/estado$")),
        ("POST", new Regex(@"^/api/solicitudes-autorizacion/\d+/consumir$")),

        // Endpoints de SINCRONIZACIÓN de empresas enlazadas: el middleware entra ANTES de los
        // endpoints, así que tienen que estar aquí o todo el sync rebota con 401.
        // El middleware NO los autentica; se autorizan dentro del propio endpoint.
        ("POST", new Regex(@"^/api/sync/hola$")),
        ("POST", new Regex(@"^/api/sync/subir$")),
        ("POST", new Regex(@"^/api/sync/bajar$"))
    };

    /// <summary>Rutas que NO exigen sesión PERO sólo se sirven si el cliente llega desde el propio servidor
    /// (loopback). Esta ruta sólo da acceso al propio equipo, no a cualquiera de la red.</summary>
    private static readonly HashSet<string> RutasSoloLocales = new()
    {
        "POST /api/admin/respaldo-nube/ejecutar-local"
    };

    public SesionMiddleware(RequestDelegate siguiente)
    {
        _siguiente = siguiente;
    }

    public async Task InvokeAsync(HttpContext context)
    {
        bool requiereToken = false;

        // 1) Resolver el token y, si existe sesión activa, exponerla durante esta petición.
        string authorization = context.Request.Headers["Authorization"].ToString();
        // Only the exact prefix "Bearer " with that casing and a single space is recognised. Any
        // other scheme is treated as no token.
        if (!string.IsNullOrEmpty(authorization) && authorization.StartsWith("Bearer "))
        {
            {
                // Spaces around the token are trimmed before the lookup. An unknown or expired
                // token resolves to null and is treated like no header at all.
                ContextoSesion? resuelta = SesionStore.Resolver(authorization.Substring("Bearer ".Length).Trim());
                if (resuelta is not null)
                {
                    // A missing header reads as an empty string, so FormularioActual is never null
                    // here.
                    ContextoSesion resueltaTmp = resuelta;

                    // El cliente indica el formulario del escritorio que atendía esta petición.
                    // Puede venir vacío si nadie lo ha declarado.
                    resueltaTmp.FormularioActual = context.Request.Headers["X-TELTAREL-Formulario"].ToString();

                    // Sesion.Actual is set only when the token resolved. On public routes without
                    // a session it is left untouched.
                    Sesion.Actual = resuelta;
                    // Despite the name, this flag means "a valid session was found", not that the
                    // route requires one.
                    requiereToken = true;
                }
            }
        }

        // 2) Si no hay sesión, sólo se deja pasar si es una ruta pública; el resto se rechaza.
        if (!requiereToken && !EsRutaPublica(context))
        {
            // The body is plain text, not a JSON error object.
            context.Response.StatusCode = StatusCodes.Status401Unauthorized;
            await context.Response.WriteAsync("Sesion invalida o ausente.");
            return;
        }

        await _siguiente(context);
    }

    private static bool EsRutaPublica(HttpContext context)
    {
        string metodo = context.Request.Method;
        string ruta = context.Request.Path.Value ?? "";

        // The key is built as "METHOD /path". The set uses the default ordinal comparer, so casing
        // or a trailing slash breaks the match.
        if (RutasPublicasExactas.Contains(metodo + " " + ruta))
            return true;

        // A local-only route returns here in either case. It is never also checked against the
        // public patterns.
        if (RutasSoloLocales.Contains(metodo + " " + ruta))
        {
            System.Net.IPAddress? remota = context.Connection.RemoteIpAddress;
            // A connection with no known remote address is rejected.
            return remota is not null && System.Net.IPAddress.IsLoopback(remota);
        }

        foreach ((string metodoPatron, Regex patron) in PatronesPublicos)
        {
            if (string.Equals(metodoPatron, metodo, StringComparison.Ordinal) && patron.IsMatch(ruta))
                return true;
        }

        return false;
    }
}
