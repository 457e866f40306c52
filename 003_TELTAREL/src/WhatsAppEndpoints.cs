/*
 * Maps the WhatsApp HTTP API onto the application: configuration, event notices, message
 * templates, the outbound queue and the contact consent register. Each handler first checks a
 * permission key on the static session (whaConfig, whaEventos, whaPlantillas, whaBandeja or
 * whaConsentimiento), then delegates to WhatsAppPos, WhatsAppEventosPos or WhatsAppPlantillasPos.
 * Handlers that scope data by company take the company id from the session, never from the request
 * body. Mapear must run once at startup, before the app starts serving.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL
{
    public static class WhatsAppEndpoints
    {
        /// <summary>
        /// A denied permission is answered with HTTP 400 carrying a Spanish message built from the
        /// action text, e.g. "No tienes permiso para configurar WhatsApp.".
        /// </summary>
        private static IResult SinPermiso(string permiso) => Results.BadRequest(new ErrorResponseDTO { Mensaje = $"No tienes permiso para {permiso}." });
        /// <summary>
        /// Clamps the session's active company to at least 1: an id of 0 or a negative id becomes
        /// 1, while 5 stays 5.
        /// </summary>
        private static int EmpresaDeLaSesion() => Math.Max(1, Sesion.EmpresaActivaId);

        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/whatsapp/config", () => Sesion.TienePermiso("whaConfig") ? Results.Ok(WhatsAppPos.ObtenerConfig(EmpresaDeLaSesion())) : SinPermiso("configurar WhatsApp"));
            app.MapPost("/api/whatsapp/config", (GuardarConfigWhatsAppRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("whaConfig")) return SinPermiso("configurar WhatsApp");
                // The incoming EmpresaId is overwritten before saving, so a client cannot target
                // another company. The response re-reads the saved config rather than echoing the
                // request, and any exception becomes a 400 with its message.
                try { req.Config.EmpresaId = EmpresaDeLaSesion(); WhatsAppPos.GuardarConfig(req.Config, req.NuevoAppSecret); return Results.Ok(WhatsAppPos.ObtenerConfig(req.Config.EmpresaId)); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });
            app.MapPost("/api/whatsapp/probar", (GuardarConfigWhatsAppRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("whaConfig")) return SinPermiso("configurar WhatsApp");
                // ProbarConexion reports success as its return value and writes a text into nombre
                // through ref; that text becomes the response message.
                string nombre = "";
                // A null request or null Config falls back to an empty token string.
                return Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = WhatsAppPos.ProbarConexion(EmpresaDeLaSesion(), req?.Config?.NuevoToken ?? "", ref nombre), Mensaje = nombre });
            });
            // Returns whatever EnviarPrueba produces for the given phone and template, scoped to
            // the session company.
            app.MapPost("/api/whatsapp/enviar-prueba", (EnvioPruebaWhatsAppRequestDTO req) => Sesion.TienePermiso("whaConfig") ? Results.Ok(WhatsAppPos.EnviarPrueba(EmpresaDeLaSesion(), req.Telefono, req.PlantillaId)) : SinPermiso("configurar WhatsApp"));

            app.MapGet("/api/whatsapp/eventos", () => Sesion.TienePermiso("whaEventos") ? Results.Ok(WhatsAppEventosPos.ListarParaConfigurar(EmpresaDeLaSesion())) : SinPermiso("configurar los avisos de WhatsApp"));
            app.MapPost("/api/whatsapp/eventos", (WhatsAppEventosPos.EventoDTO req) =>
            {
                if (!Sesion.TienePermiso("whaEventos")) return SinPermiso("configurar los avisos de WhatsApp");
                try { WhatsAppEventosPos.GuardarConfiguracion(EmpresaDeLaSesion(), req); return Results.Ok(); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });
            app.MapPost("/api/whatsapp/eventos/modulo", (ActivarModuloWhatsAppRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("whaEventos")) return SinPermiso("configurar los avisos de WhatsApp");
                // n is the count ActivarModulo reports, giving a message such as "3 aviso(s) de X
                // encendidos.", or "apagados" when Activo is false.
                try { var n = WhatsAppEventosPos.ActivarModulo(EmpresaDeLaSesion(), req.Modulo, req.Activo); return Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = true, Mensaje = $"{n} aviso(s) de {req.Modulo} {(req.Activo ? "encendidos" : "apagados")}." }); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });

            // Plantillas de mensaje.
            app.MapGet("/api/whatsapp/plantillas", () => Sesion.TienePermiso("whaPlantillas") ? Results.Ok(WhatsAppPlantillasPos.Listar(EmpresaDeLaSesion())) : SinPermiso("ver las plantillas de WhatsApp"));
            app.MapPost("/api/whatsapp/plantillas", (WhatsAppPlantillasPos.PlantillaDTO req) =>
            {
                if (!Sesion.TienePermiso("whaPlantillas")) return SinPermiso("editar las plantillas de WhatsApp");
                try
                {
                    // Las propias: la empresa activa. Si se guardan como base de fábrica
                    // (sin empresa), se guardan como plantilla propia para no sobreescribir
                    // la base de otras empresas.
                    if (req.EmpresaId is null || req.EmpresaId != EmpresaDeLaSesion()) { req.EmpresaId = EmpresaDeLaSesion(); req.Id = 0; }
                    // When the branch above fires, Id is 0 when handed to Guardar; the response
                    // carries whichever id Guardar returns.
                    return Results.Ok(new WhatsAppIdResponseDTO { Id = WhatsAppPlantillasPos.Guardar(req) });
                }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });
            app.MapPost("/api/whatsapp/plantillas/{id}/adoptar-fabrica", (int id) =>
            {
                if (!Sesion.TienePermiso("whaPlantillas")) return SinPermiso("editar las plantillas de WhatsApp");
                // The script folder is resolved on every call from the "whatsapp" key and passed
                // to the template lookup.
                string carpeta = SistemaBootstrap.ResolverCarpetaScript("whatsapp");
                bool ok = WhatsAppPlantillasPos.AdoptarVersionDeFabrica(id, carpeta);
                // A missing factory version is still HTTP 200, with Exito false and an explanatory
                // message.
                return Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = ok, Mensaje = ok ? "Se adopto la version de fabrica." : "No se encontro una version de fabrica para esa plantilla." });
            });

            // Bandeja de salida.
            app.MapGet("/api/whatsapp/cola", (DateTime? desde, DateTime? hasta, string? estado) =>
                Sesion.TienePermiso("whaBandeja")
                    ? Results.Ok(WhatsAppPos.ListarCola(EmpresaDeLaSesion(), desde ?? DateTime.Today.AddDays(-7), hasta ?? DateTime.Today, estado ?? "TODOS", 500))
                    : SinPermiso("ver la bandeja de WhatsApp"));
            app.MapGet("/api/whatsapp/estadisticas", (DateTime? desde, DateTime? hasta) =>
                Sesion.TienePermiso("whaBandeja")
                    ? Results.Ok(WhatsAppPos.Estadisticas(EmpresaDeLaSesion(), desde ?? new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1), hasta ?? DateTime.Today))
                    : SinPermiso("ver la bandeja de WhatsApp"));
            // Exito is always true here; the message reports how many of the given ids Reintentar
            // counted.
            app.MapPost("/api/whatsapp/cola/reintentar", (IdsWhatsAppRequestDTO req) => Sesion.TienePermiso("whaBandeja") ? Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = true, Mensaje = $"{WhatsAppPos.Reintentar(EmpresaDeLaSesion(), req.Ids)} mensaje(s) reencolados." }) : SinPermiso("operar la bandeja de WhatsApp"));
            app.MapPost("/api/whatsapp/cola/cancelar", (IdsWhatsAppRequestDTO req) => Sesion.TienePermiso("whaBandeja") ? Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = true, Mensaje = $"{WhatsAppPos.Cancelar(EmpresaDeLaSesion(), req.Ids)} mensaje(s) cancelados." }) : SinPermiso("operar la bandeja de WhatsApp"));
            // DrenarCola gets 200 and true and no company argument; the message reports its
            // returned count.
            app.MapPost("/api/whatsapp/cola/enviar-ahora", () => Sesion.TienePermiso("whaBandeja")
                ? Results.Ok(new WhatsAppPos.WhatsAppResultadoDTO { Exito = true, Mensaje = $"{WhatsAppPos.DrenarCola(200, true)} mensaje(s) enviados." })
                : SinPermiso("operar la bandeja de WhatsApp"));

            // Consentimiento de contacto (padron).
            app.MapGet("/api/whatsapp/consentimiento", (string? estado) => Sesion.TienePermiso("whaConsentimiento") ? Results.Ok(WhatsAppPos.ListarConsentimientos(EmpresaDeLaSesion(), estado ?? "TODOS", 1000)) : SinPermiso("ver el padron de consentimiento"));
            // The candidate type defaults to "CLIENTE", with at most 1000 rows.
            app.MapGet("/api/whatsapp/consentimiento/candidatos", (string? tipo) => Sesion.TienePermiso("whaConsentimiento") ? Results.Ok(WhatsAppPos.CandidatosSinConsentimiento(EmpresaDeLaSesion(), tipo ?? "CLIENTE", 1000)) : SinPermiso("ver el padron de consentimiento"));
            app.MapPost("/api/whatsapp/consentimiento", (WhatsAppPos.WhatsAppConsentimientoDTO req) =>
            {
                if (!Sesion.TienePermiso("whaConsentimiento")) return SinPermiso("editar el padron de consentimiento");
                // The raw phone is preferred when present, with the plain phone used only if
                // TelefonoCrudo is null. A blank origin is recorded as "PANTALLA", and the current
                // session user is stored with the entry.
                try { WhatsAppPos.RegistrarConsentimiento(EmpresaDeLaSesion(), req.DestinatarioTipo, req.DestinatarioId, req.TelefonoCrudo ?? req.Telefono, req.Estado, string.IsNullOrWhiteSpace(req.Origen) ? "PANTALLA" : req.Origen, req.Texto, Sesion.UsuarioActualID); return Results.Ok(); }
                catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
            });
        }
    }
}
