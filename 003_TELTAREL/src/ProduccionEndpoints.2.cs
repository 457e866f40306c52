/*
 * Registers the HTTP routes for production recipes, work centers, material explosion and
 * production orders on the given WebApplication, and each route hands its work to a static
 * ProduccionPos method. Write routes bind a JSON body DTO and call ProduccionPos inside a
 * try/catch, which turns any exception into a 400 carrying only the message. Read routes pass the
 * DataTable they get through DataTableJson.AJson and return it with 200.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.VisualBasic.CompilerServices;
using TELTAREL;

namespace TELTAREL
{
    /// <summary>
    /// The StandardModule attribute marks the class as a Visual Basic module, and its only member
    /// is static.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public sealed class ProduccionEndpoints
    {
        /// <summary>Registra los endpoints de módulo Producción (POS).</summary>
        public static void Mapear(Microsoft.AspNetCore.Builder.WebApplication app)
        {
            // GuardarRecetaRequestDTO fields, including the line and work-center collections, are
            // passed to GuardarReceta unchanged, and the id it returns is sent back as
            // IdResponseDTO.
            _ = app.MapPost("/api/produccion/receta", (GuardarRecetaRequestDTO req) =>
            {
                try
                {
                    var id = ProduccionPos.GuardarReceta(req.ArticuloId, req.CantidadRendimiento, req.UnidadId, req.Lineas, req.CentrosTrabajo, req.Notas, req.UsuarioId);
                    return Microsoft.AspNetCore.Http.Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    // The Visual Basic Err state is set with the exception and cleared again
                    // before returning, so it is reset after each handled failure; only ex.Message
                    // reaches the client, not the stack trace or inner exceptions.
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            // ObtenerRecetaPorArticulo yields one DataRow or null. Clone copies the columns of the
            // row's table without its rows, and ImportRow adds a copy of that one row. A found
            // recipe therefore becomes a one-row table, while null leaves an empty table with no
            // columns, and both cases answer 200 rather than 404.
            _ = app.MapGet("/api/produccion/receta/por-articulo/{articuloId}", (int articuloId) =>
            {
                var row = ProduccionPos.ObtenerRecetaPorArticulo(articuloId);
                var dt = new System.Data.DataTable();
                if (row is not null)
                {
                    dt = row.Table.Clone();
                    dt.ImportRow(row);
                }
                return Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(dt));
            });
            // Read routes have no try/catch, so an exception from ProduccionPos or AJson is not
            // turned into a 400 here and falls to the framework's own error handling.
            _ = app.MapGet("/api/produccion/receta/{recetaId}/lineas", (int recetaId) => Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(ProduccionPos.ObtenerLineasReceta(recetaId))));
            _ = app.MapGet("/api/produccion/centros-trabajo", () => Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(ProduccionPos.ObtenerCentrosTrabajo())));
            _ = app.MapPost("/api/produccion/centro-trabajo/guardar", (GuardarCentroTrabajoRequestDTO req) =>
            {
                try
                {
                    // Id and Activo go to GuardarCentroTrabajo along with the other fields, and
                    // how a given Id value is treated is decided there.
                    var id = ProduccionPos.GuardarCentroTrabajo(req.Id, req.Codigo, req.Nombre, req.Tipo, req.CostoHora, req.Descripcion, req.Activo);
                    return Microsoft.AspNetCore.Http.Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            _ = app.MapGet("/api/produccion/receta/{recetaId}/centros-trabajo", (int recetaId) => Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(ProduccionPos.ObtenerCentrosTrabajoReceta(recetaId))));
            // The faltantes result is returned as is, so the framework's JSON serializer writes it
            // instead of DataTableJson.AJson, and its shape follows whatever ExplotarMateriales
            // returns.
            _ = app.MapPost("/api/produccion/explotar-materiales", (ExplotarMaterialesRequestDTO req) =>
            {
                try
                {
                    var faltantes = ProduccionPos.ExplotarMateriales(req.ArticuloId, req.CantidadPlaneada, req.AlmacenMateriaPrimaId);
                    return Microsoft.AspNetCore.Http.Results.Ok(faltantes);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            _ = app.MapPost("/api/produccion/orden", (CrearOrdenRequestDTO req) =>
            {
                try
                {
                    var id = ProduccionPos.CrearOrden(req.ArticuloId, req.CantidadPlaneada, req.SucursalId, req.AlmacenMateriaPrimaId, req.AlmacenProductoTerminadoId, req.UsuarioId, req.Observaciones);
                    return Microsoft.AspNetCore.Http.Results.Ok(new IdResponseDTO { Id = id });
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            // Terminar and cancelar share OrdenAccionRequestDTO, but only cancelar reads Motivo,
            // so a Motivo sent to terminar is ignored; success on either is an empty 200.
            _ = app.MapPost("/api/produccion/orden/terminar", (OrdenAccionRequestDTO req) =>
            {
                try
                {
                    ProduccionPos.TerminarOrden(req.OrdenId, req.UsuarioId);
                    return Microsoft.AspNetCore.Http.Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            _ = app.MapPost("/api/produccion/orden/cancelar", (OrdenAccionRequestDTO req) =>
            {
                try
                {
                    ProduccionPos.CancelarOrden(req.OrdenId, req.UsuarioId, req.Motivo);
                    return Microsoft.AspNetCore.Http.Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    Microsoft.AspNetCore.Http.IResult result = Microsoft.AspNetCore.Http.Results.BadRequest(new ErrorResponseDTO { Mensaje = ex2.Message });
                    ProjectData.ClearProjectError();
                    return result;
                }
            });
            // sucursalId and estatus are nullable and arrive as null when omitted from the query
            // string. desde and hasta are non-nullable DateTime values, so binding treats them as
            // required and rejects a request missing either with 400 before the handler runs.
            _ = app.MapGet("/api/produccion/ordenes", (int? sucursalId, string? estatus, DateTime desde, DateTime hasta) => Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(ProduccionPos.ObtenerOrdenes(sucursalId, estatus, desde, hasta))));
            // ordenId comes from the route; a value that does not parse as int fails binding with
            // 400.
            _ = app.MapGet("/api/produccion/orden/{ordenId}/detalle", (int ordenId) => Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(ProduccionPos.ObtenerDetalleOrden(ordenId))));
        }
    }
}
