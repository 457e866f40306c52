/*
 * Registers the HTTP routes of synchronization. Three POST routes for remote sites each pass the
 * posted envelope through Autenticar (site code and token on its own connection), then record a
 * handshake, apply an uploaded package, or build a catalog package to download. The administrative
 * routes each check permissions through PermisosApi.Denegado first, then list sites, report
 * status, activate the local site, register or remove remote sites, adopt the central catalog, or
 * run a cycle. The subir and bajar routes turn exceptions into a JSON error with status 500, while
 * administrative routes that catch exceptions answer 400 with the message.
 */
using System;
using System.Collections.Generic;

using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Npgsql;

namespace TELTAREL;

/// <summary>
/// Parte servidor de la sincronizacion: los endpoints a los que llaman los sitios para entregar sus
/// operaciones y recoger el catalogo, autenticados con el codigo y el token de cada sitio.
/// Ademas estan las rutas de administracion de sitios y del ciclo de sincronizacion
/// (<see cref="SincronizacionAgente"/>).
/// </summary>
public sealed class SincronizacionEndpoints
{
    /// <summary>Registra las rutas. <paramref name="app"/> es el WebApplication ya construido.</summary>
    public static void Mapear(WebApplication app)
    {
        // --- recepcion: lo que los sitios le entregan a este TELTAREL ---
        app.MapPost("/api/sync/hola", (SobreSyncDTO sobre) =>
        {
            // Autenticar sets sitio only when it returns null, so a non-null error is returned
            // unchanged and sitio is never read while still null.
            SitioSyncDTO sitio = null;
            IResult error = Autenticar(sobre, out sitio);
            if (error is not null) return error;
            // recibido: false records a plain contact; subir passes true only after a package has
            // been fully applied.
            SincronizacionPos.MarcarConexion(sitio.Id, recibido: false);
            // Answers with the site's stored name and interval in seconds along with a fixed
            // central version string.
            return Results.Ok(new RespuestaHolaDTO { Ok = true, SitioNombre = sitio.Nombre, IntervaloSegundos = sitio.IntervaloSegundos, VersionCentral = "3.194" });
        });

        app.MapPost("/api/sync/subir", (SobreSyncDTO sobre) =>
        {
            SitioSyncDTO sitio = null;
            IResult error = Autenticar(sobre, out sitio);
            if (error is not null) return error;
            // An envelope without a package is accepted as a no-op: an empty result comes back and
            // no marks, projections, connection time or log entry are written.
            if (sobre.Paquete is null) return Results.Ok(new ResultadoSyncDTO());

            try
            {
                // The package is applied before anything else; the result carries per-table marks,
                // the documents applied, and the applied and skipped counts used below.
                ResultadoSyncDTO resultado = SincronizacionPos.AplicarPaquete(sobre.Paquete);
                // Se guarda, por tabla, hasta donde llego lo que subio el sitio.
                using (NpgsqlConnection cnMarcas = Conexion.ObtenerConexion())
                {
                    cnMarcas.Open();
                    foreach (KeyValuePair<string, long> marca in resultado.Marcas)
                        SincronizacionPos.GuardarMarca(cnMarcas, sitio.Id, marca.Key, "SUBE", marca.Value);
                }
                // Projections are rebuilt only for the documents this package applied, scoped to
                // the sending site.
                SincronizacionPos.ReconstruirProyecciones(sitio.Id, resultado.DocumentosAplicados);
                // Reached only if every earlier step succeeded; any exception skips this and the
                // success log and goes to the catch below.
                SincronizacionPos.MarcarConexion(sitio.Id, recibido: true);
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR", "OK",
                    resultado.Aplicados, $"Aplicados {resultado.Aplicados}, ya estaban {resultado.Omitidos}.");
                return Results.Ok(resultado);
            }
            catch (Exception ex)
            {
                // Marks already saved before a later failure (for example while rebuilding
                // projections) stay saved; only the log entry and the 500 response report the
                // error.
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR", "ERROR", mensaje: ex.Message);
                return Results.Json(new ErrorResponseDTO { Mensaje = ex.Message }, statusCode: 500);
            }
        });

        // --- entrega: este TELTAREL le arma el catalogo a un sitio para que baje ---
        app.MapPost("/api/sync/bajar", (SobreSyncDTO sobre) =>
        {
            SitioSyncDTO sitio = null;
            IResult error = Autenticar(sobre, out sitio);
            if (error is not null) return error;
            try
            {
                // The catalog is built for this site starting from the point the site reports in
                // DesdeCatalogo; the second argument is always 0 here.
                PaqueteSyncDTO paquete = SincronizacionPos.ArmarPaqueteCatalogo(sitio, 0, sobre.DesdeCatalogo);
                // bajo: true records that the site downloaded, as opposed to the handshake in hola
                // or the upload in subir.
                SincronizacionPos.MarcarConexion(sitio.Id, recibido: false, bajo: true);
                // The log stores the package's total row count as the amount sent.
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "ENVIAR_CATALOGO", "OK", paquete.TotalFilas);
                return Results.Ok(paquete);
            }
            catch (Exception ex)
            {
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "ENVIAR_CATALOGO", "ERROR", mensaje: ex.Message);
                return Results.Json(new ErrorResponseDTO { Mensaje = ex.Message }, statusCode: 500);
            }
        });

        // --- administracion ---
        app.MapGet("/api/sync/sitios", () =>
        {
            // Denegado yields a ready response when the caller lacks the permission and null
            // otherwise; that response is returned unchanged.
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            return Results.Ok(SincronizacionPos.ObtenerSitios());
        });

        app.MapGet("/api/sync/catalogo-tablas", () =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion", "sisEstadoSincronizacion");
            if (bloqueo is not null) return bloqueo;
            return Results.Ok(SincronizacionPos.TablasDeCatalogo());
        });

        app.MapGet("/api/sync/estado", () =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            return Results.Ok(SincronizacionPos.ObtenerEstado());
        });

        app.MapPost("/api/sync/activar-local", (ActivarSitioRequestDTO dto) =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try
            {
                // The code returned by ActivarSitioLocal is what goes back to the caller, not the
                // one sent in the request.
                string codigo = SincronizacionPos.ActivarSitioLocal(dto.Codigo, dto.Nombre, dto.EsCentral, dto.BloqueId, dto.UrlCentral);
                return Results.Ok(new ActivarSitioResponseDTO { Codigo = codigo });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sync/configurar-central", (ConfigurarCentralRequestDTO dto) =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try { SincronizacionAgente.ConfigurarCentral(dto.Codigo, dto.Nombre, dto.Url, dto.Token); return Results.Ok(); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sync/sitios/registrar", (RegistrarSitioRequestDTO dto) =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try
            {
                // The site and its branches are registered together; the resulting token is
                // returned, and site routes later authenticate envelopes by code and token.
                string token = SincronizacionPos.RegistrarSitioRemoto(dto.Sitio, dto.Sucursales);
                return Results.Ok(new RegistrarSitioResponseDTO { Token = token });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sync/sitios/{codigo}/eliminar", (string codigo) =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try { SincronizacionPos.EliminarSitio(codigo); return Results.Ok(); }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sync/adoptar-catalogo", () =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try
            {
                // mensaje starts empty and is passed by ref so AdoptarCatalogoDelCentral can fill
                // it; the returned count goes into Bajados.
                string mensaje = "";
                int bajados = SincronizacionAgente.AdoptarCatalogoDelCentral(ref mensaje);
                return Results.Ok(new ResultadoCicloDTO { Ok = true, Bajados = bajados, Mensaje = mensaje });
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapPost("/api/sync/ciclo", () =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            // Ciclo fills resultado through ref and it is returned as given; this route has no try
            // block of its own.
            ResultadoCicloDTO resultado = null;
            SincronizacionAgente.Ciclo(ref resultado);
            return Results.Ok(resultado);
        });

        app.MapPost("/api/sync/probar", () =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            return Results.Ok(SincronizacionAgente.Saludar());
        });

        // Reinicia las marcas de un sitio, opcionalmente solo en una direccion.
        app.MapPost("/api/sync/sitios/{codigo}/reiniciar-marcas", (string codigo, string direccion) =>
        {
            IResult bloqueo = PermisosApi.Denegado("sisSitiosSincronizacion");
            if (bloqueo is not null) return bloqueo;
            try
            {
                using NpgsqlConnection cn = Conexion.ObtenerConexion();
                cn.Open();
                // The site is looked up by code first, so an unknown code answers 400 with a
                // message before any mark is touched.
                SitioSyncDTO sitio = SincronizacionPos.SitioPorCodigo(cn, codigo);
                if (sitio is null) return Results.BadRequest(new ErrorResponseDTO { Mensaje = $"No existe el sitio {codigo}." });
                // direccion comes from the query string and may be absent; null is passed on as an
                // empty string.
                SincronizacionPos.ReiniciarMarcas(sitio.Id, direccion ?? "");
                return Results.Ok();
            }
            catch (Exception ex) { return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
    }

    /// <summary>
    /// Valida en un solo lugar lo que comparten los endpoints de los sitios: que llegue el sobre, que la licencia
    /// tenga el modulo MULTISITIO y que el codigo y el token del sitio sean validos. Devuelve null si todo esta bien.
    /// </summary>
    private static IResult Autenticar(SobreSyncDTO sobre, out SitioSyncDTO sitio)
    {
        // Cleared first so every early return leaves the caller with a null site.
        sitio = null;
        // A missing body is rejected before any connection is opened.
        if (sobre is null) return Results.Json(new ErrorResponseDTO { Mensaje = "Falta el sobre." }, statusCode: 400);
        using (NpgsqlConnection cn = Conexion.ObtenerConexion())
        {
            cn.Open();
            // The licence is checked before the credentials, so without the MULTISITIO module
            // every site gets 409 regardless of its token.
            if (!LicenciaPos.ModulosDisponibles(cn).Contains("MULTISITIO"))
                return Results.Json(new ErrorResponseDTO { Mensaje = "Este TELTAREL no tiene el modulo MULTISITIO en su licencia, asi que no acepta sitios." }, statusCode: 409);
            // Authentication reuses the same connection; the null check on the result happens
            // after the connection is disposed.
            sitio = SincronizacionPos.AutenticarSitio(cn, sobre.Codigo, sobre.Token);
        }
        // A null site from AutenticarSitio becomes 401; only when every check passes does this
        // return null with sitio set.
        if (sitio is null)
            return Results.Json(new ErrorResponseDTO { Mensaje = "Sitio o token invalidos." }, statusCode: 401);
        return null;
    }
}
