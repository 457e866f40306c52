/*
 * Registers the promotions HTTP routes on the web application: reading the promotion catalog,
 * expiry notices, conditions and prizes; saving headers, NxM promotions, conditions and prizes;
 * deleting conditions and prizes; and a live evaluation. Each handler passes its work to
 * PromocionesPos and converts table results with DataTableJson.AJson before returning 200 OK.
 * Every route except the evaluation first calls PermisosApi.Denegado with "posPromociones" and
 * returns that result unchanged when it is not null. Save routes and the evaluation turn any
 * exception into a 400 carrying the exception message, while read and delete routes have no such
 * handling.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;

namespace TELTAREL
{
    /// <summary>Endpoints /api/promociones/* del motor de promociones del POS.</summary>
    public static class PromocionesEndpoints
    {
        /// <summary>
        /// Must be called on the built WebApplication before it starts running, because it only
        /// adds route mappings and does nothing else.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // Catalogo / avisos de vigencia
            app.MapGet("/api/promociones", (int empresaId, bool? soloActivas) =>
            {
                // The permission check runs before any data access, so a denied caller gets the
                // denial result without PromocionesPos being touched.
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                // A null soloActivas and false both pass false, so only an explicit
                // soloActivas=true passes true.
                return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerPromociones(empresaId, soloActivas == true)));
            });
            app.MapGet("/api/promociones/avisos-vigencia", (int empresaId, int? dias) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                // When dias is omitted the window defaults to 90. For example, a request without
                // dias calls ObtenerAvisosVigencia(empresaId, 90).
                return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerAvisosVigencia(empresaId, dias ?? 90)));
            });

            // Detalles
            app.MapGet("/api/promociones/{promocionId}/condiciones", (int promocionId) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerCondiciones(promocionId)));
            });
            app.MapGet("/api/promociones/{promocionId}/premios", (int promocionId) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                return Results.Ok(DataTableJson.AJson(PromocionesPos.ObtenerPremios(promocionId)));
            });

            // Encabezado
            app.MapPost("/api/promociones/guardar", (GuardarPromocionRequestDTO req) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                try
                {
                    // The id returned by GuardarPromocion is wrapped in IdResponseDTO, so the
                    // client receives an object with an Id field rather than a bare number.
                    return Results.Ok(new IdResponseDTO { Id = PromocionesPos.GuardarPromocion(req.EmpresaId, req.Promocion) });
                }
                catch (Exception ex)
                {
                    // Any exception, whether from validation or otherwise, becomes a 400 whose
                    // Mensaje is ex.Message, so the client sees the exception text as thrown.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
            app.MapPost("/api/promociones/nxm", (CrearNxMRequestDTO req) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                try
                {
                    // Lleva and Paga are passed through unchanged, so any checks on them happen
                    // inside CrearNxM, and an error it throws reaches the client through the catch
                    // below.
                    return Results.Ok(new IdResponseDTO
                    {
                        Id = PromocionesPos.CrearNxM(req.EmpresaId, req.Promocion, req.ArticuloId, req.Lleva, req.Paga)
                    });
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Detalles
            app.MapPost("/api/promociones/condiciones/guardar", (GuardarCondicionPromocionRequestDTO req) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                try
                {
                    // On success the route returns an empty 200, so the caller gets no id for the
                    // saved condition.
                    PromocionesPos.GuardarCondicion(req.PromocionId, req.Condicion);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
            app.MapPost("/api/promociones/premios/guardar", (GuardarPremioPromocionRequestDTO req) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                try
                {
                    PromocionesPos.GuardarPremio(req.PromocionId, req.Premio);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
            app.MapPost("/api/promociones/condiciones/{id}/eliminar", (long id) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                // With no try block here, an exception from EliminarCondicion is not turned into a
                // 400 and propagates to the ASP.NET Core pipeline.
                PromocionesPos.EliminarCondicion(id);
                return Results.Ok();
            });
            app.MapPost("/api/promociones/premios/{id}/eliminar", (long id) =>
            {
                IResult? denegado = PermisosApi.Denegado("posPromociones");
                if (denegado is not null) return denegado;
                PromocionesPos.EliminarPremio(id);
                return Results.Ok();
            });

            // Evaluacion en vivo
            app.MapPost("/api/promociones/evaluar", (EvaluarPromocionesRequestDTO req) =>
            {
                // This route calls no permission check, so the request's Contexto and Lineas go
                // straight to Evaluar and its result object is serialized as returned.
                try
                {
                    return Results.Ok(PromocionesPos.Evaluar(req.EmpresaId, req.Contexto, req.Lineas));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }
    }
}
