using TELTAREL;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using System;
using Microsoft.VisualBasic;

namespace TELTAREL
{
    /// <summary>
    /// Endpoints REST de KITs POS: componentes y explosión para la venta en punto de
    /// venta. Consulta y gestión de componentes bajo módulo de permiso "posArticulos";
    /// la explosión no valida permiso.
    /// </summary>
    public static class KitsEndpoints
    {
        #region Método: Mapear

        /// <summary>
        /// Registra los endpoints REST de KITs POS.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/kits/{kitArticuloId}/componentes", (int kitArticuloId) =>
            {
                var denegado = PermisosApi.Denegado("posArticulos");
                if (denegado is not null) return denegado;
                return Results.Ok(DataTableJson.AJson(KitsPos.ObtenerComponentes(kitArticuloId)));
            });

            app.MapGet("/api/kits/{articuloId}/es-kit", (int articuloId) =>
            {
                var denegado = PermisosApi.Denegado("posArticulos");
                if (denegado is not null) return denegado;
                return Results.Ok(KitsPos.EsKit(articuloId));
            });

            app.MapPost("/api/kits/componentes/guardar", (GuardarComponenteKitRequestDTO req) =>
            {
                var denegado = PermisosApi.Denegado("posArticulos");
                if (denegado is not null) return denegado;
                try
                {
                    KitsPos.GuardarComponente(req.KitArticuloId, req.Componente);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapPost("/api/kits/componentes/{id}/eliminar", (long id) =>
            {
                var denegado = PermisosApi.Denegado("posArticulos");
                if (denegado is not null) return denegado;
                try
                {
                    KitsPos.EliminarComponente(id);
                    return Results.Ok();
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            app.MapGet("/api/kits/{kitArticuloId}/explotar", (int kitArticuloId, int sucursalId, int listaPrecioId, decimal cantidad) =>
            {
                try
                {
                    return Results.Ok(KitsPos.Explotar(kitArticuloId, sucursalId, listaPrecioId, cantidad));
                }
                catch (Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }
        #endregion
    }

#if !SERVIDOR_VB // StringResponseDTO stands in the VB server
    /// <summary>
    /// Respuesta con un único valor de texto.
    /// </summary>
    public class StringResponseDTO
    {
        #region Atributos

        private string _Valor;

        #endregion

        #region Propiedades

        public string Valor { get => _Valor; set => _Valor = value; }

        #endregion
    }
#endif
}
