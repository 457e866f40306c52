/*
 * Maps the price routes for an article: range prices per article and branch, and prices per
 * branch. Each has a GET that returns a DataTable as JSON and a POST that saves lines. Only the
 * two POST routes consult PermisosApi.Denegado("posArticulos"), returning its IResult unchanged
 * when it is non-null. The GETs call PreciosPos directly, and save exceptions become 400 responses
 * holding the message.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL
{
    /// <summary>
    /// Body of POST /api/precios/rango/guardar, whose three fields are handed unchanged to
    /// PreciosPos.GuardarPreciosRango.
    /// </summary>
    public class GuardarPreciosRangoRequestDTO
    {
        private int _ArticuloId;
        public int ArticuloId { get => _ArticuloId; set => _ArticuloId = value; }

        private int _SucursalId;
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }

        private List<LineaPrecioRangoInfo> _Lineas;
        public List<LineaPrecioRangoInfo> Lineas { get => _Lineas; set => _Lineas = value; }

        public GuardarPreciosRangoRequestDTO() : base()
        {
        }
    }

    /// <summary>
    /// Carries no SucursalId, so only ArticuloId and Lineas reach GuardarPreciosPorSucursal.
    /// </summary>
    public class GuardarPreciosSucursalRequestDTO
    {
        private int _ArticuloId;
        public int ArticuloId { get => _ArticuloId; set => _ArticuloId = value; }

        private List<LineaPrecioSucursalInfo> _Lineas;
        public List<LineaPrecioSucursalInfo> Lineas { get => _Lineas; set => _Lineas = value; }

        public GuardarPreciosSucursalRequestDTO() : base()
        {
        }
    }

    public static class PreciosEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            // Neither parameter is in the route template, so both bind from the query string, as
            // in /api/precios/rango?articuloId=5&sucursalId=2.
            app.MapGet("/api/precios/rango", (int articuloId, int sucursalId) =>
                Results.Ok(DataTableJson.AJson(PreciosPos.ObtenerPreciosRango(articuloId, sucursalId))));

            app.MapPost("/api/precios/rango/guardar", (GuardarPreciosRangoRequestDTO req) =>
            {
                // The permission check sits outside the try, so a denial is returned as Denegado
                // built it and is never rewritten into a 400.
                var deny = PermisosApi.Denegado("posArticulos"); if (deny is not null) return deny;
                try
                {
                    PreciosPos.GuardarPreciosRango(req.ArticuloId, req.SucursalId, req.Lineas);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // Here articuloId comes from the path, unlike the range read.
            app.MapGet("/api/precios/por-sucursal/{articuloId}", (int articuloId) =>
                Results.Ok(DataTableJson.AJson(PreciosPos.ObtenerPreciosPorSucursal(articuloId))));

            app.MapPost("/api/precios/por-sucursal/guardar", (GuardarPreciosSucursalRequestDTO req) =>
            {
                var deny = PermisosApi.Denegado("posArticulos"); if (deny is not null) return deny;
                try
                {
                    PreciosPos.GuardarPreciosPorSucursal(req.ArticuloId, req.Lineas);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }
    }
}
