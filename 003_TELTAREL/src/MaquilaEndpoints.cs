/*
 * Registers the /api/maquila HTTP routes on the web application, and each route hands its work to
 * a MaquilaPos method. GET routes that return tables pass the result through DataTableJson.AJson.
 * Others return the MaquilaPos object as it is. POST routes that change data run three steps in
 * order: a permission check through PermisosApi.Denegado, a check that the body's UsuarioId
 * matches the session user (for operation routes), and then the MaquilaPos call. In that call any
 * exception becomes a 400 whose ErrorResponseDTO carries the exception message.
 */
using System;
using System.Runtime.CompilerServices;
using TELTAREL;
using TELTAREL.Eventos;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace TELTAREL;

/// <summary>
/// As a VB-style standard module the class holds only static members, so callers use
/// MaquilaEndpoints.Mapear(app) directly.
/// </summary>
[StandardModule]
public sealed class MaquilaEndpoints
{
    /// <summary>
    /// Lambda parameters bind by name: a {name} in the template comes from the path, other simple
    /// types come from the query string, and DTO parameters on POST routes are read from the JSON
    /// body.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // When the incluirInactivos query value is absent it is null, and the coalesce passes
        // false to ObtenerMaquiladores.
        app.MapGet("/api/maquila/maquiladores", (bool? incluirInactivos) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerMaquiladores(incluirInactivos ?? false))));
        app.MapGet("/api/maquila/maquiladores/para-combo", () => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerMaquiladoresParaCombo())));
        // This single-record lookup catches failures and answers 400 with the message, unlike the
        // table routes around it, which have no try/catch.
        app.MapGet("/api/maquila/maquilador/{maquiladorId}", (int maquiladorId) =>
        {
            try
            {
                return TypedResults.Ok(MaquilaPos.ObtenerMaquilador(maquiladorId));
            }
            catch (System.Exception exception)
            {
                // SetProjectError records the exception in the VB Err state and ClearProjectError
                // resets it before returning, so that state is cleared before the handler returns.
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result;
            }
        });
        app.MapGet("/api/maquila/almacenes-maquila", () => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerAlmacenesMaquilaParaCombo())));
        app.MapPost("/api/maquila/maquilador/guardar", (GuardarMaquiladorRequestDTO req) =>
        {
            // A non-null value from Denegado is already the rejection response and is returned
            // unchanged; null means the "maqMaquiladores" permission is granted.
            var Result = PermisosApi.Denegado("maqMaquiladores");
            if (Result is not null)
            {
                return Result;
            }

            try
            {
                // Whatever id GuardarMaquilador returns is wrapped as an IdResponseDTO so the
                // client receives {Id}.
                return TypedResults.Ok(new IdResponseDTO()
                {
                    Id = MaquilaPos.GuardarMaquilador(req.Id, req.ProveedorId, req.AlmacenId, req.SucursalId, req.CostoMaquilaDefault, req.UnidadCobroId, req.AplicaIva, req.ImpuestoId, req.ToleranciaVariacionPct, req.Observaciones, req.Activo)
                });
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result2 = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result2;
            }
        });
        // All three query values are non-nullable, so a request missing one or with one that fails
        // to parse (for example cantidadRecibida=abc) is rejected during binding and the lambda
        // never runs.
        app.MapGet("/api/maquila/proponer-consumo", (int articuloId, decimal cantidadRecibida, int almacenMaquilaId) =>
        {
            try
            {
                return TypedResults.Ok(MaquilaPos.ProponerConsumo(articuloId, cantidadRecibida, almacenMaquilaId));
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result;
            }
        });
        app.MapGet("/api/maquila/existencia-almacen/{almacenMaquilaId}", (int almacenMaquilaId) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerExistenciaAlmacenMaquila(almacenMaquilaId))));
        app.MapPost("/api/maquila/envio", (RegistrarEnvioMaquilaRequestDTO req) =>
        {
            // The permission check runs first, so a caller without "maqEnvio" gets the permission
            // response even when its UsuarioId also mismatches.
            IResult Result = PermisosApi.Denegado("maqEnvio");
            if (Result is not null)
            {
                return Result;
            }

            // The UsuarioId in the body must equal the session user; otherwise the call stops here
            // with a 403.
            Result = UsuarioNoCoincide(req.UsuarioId);
            if (Result is not null)
            {
                return Result;
            }

            try
            {
                return TypedResults.Ok(new IdResponseDTO()
                {
                    Id = MaquilaPos.RegistrarEnvio(req.MaquiladorId, req.AlmacenOrigenId, req.Lineas, req.UsuarioId, req.Observaciones, req.OrdenId)
                });
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result2 = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result2;
            }
        });
        app.MapPost("/api/maquila/recepcion", (RegistrarRecepcionMaquilaRequestDTO req) =>
        {
            IResult Result = PermisosApi.Denegado("maqRecepcion");
            if (Result is not null)
            {
                return Result;
            }

            Result = UsuarioNoCoincide(req.UsuarioId);
            if (Result is not null)
            {
                return Result;
            }

            try
            {
                // The recepcion route returns RegistrarRecepcion's result directly instead of
                // wrapping an id, so the response shape is whatever that method returns.
                return TypedResults.Ok(MaquilaPos.RegistrarRecepcion(req.MaquiladorId, req.ArticuloId, req.CantidadRecibida, req.AlmacenPtId, req.CostoMaquilaUnitario, req.Consumo, req.UsuarioId, req.Observaciones, req.UnidadId, req.OrdenId));
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result2 = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result2;
            }
        });
        app.MapPost("/api/maquila/devolucion", (RegistrarDevolucionMaquilaRequestDTO req) =>
        {
            IResult Result = PermisosApi.Denegado("maqDevolucion");
            if (Result is not null)
            {
                return Result;
            }

            Result = UsuarioNoCoincide(req.UsuarioId);
            if (Result is not null)
            {
                return Result;
            }

            try
            {
                // RegistrarDevolucion mirrors the envio route: same checks in the same order, and
                // the resulting id is wrapped in IdResponseDTO.
                return TypedResults.Ok(new IdResponseDTO()
                {
                    Id = MaquilaPos.RegistrarDevolucion(req.MaquiladorId, req.AlmacenDestinoId, req.Lineas, req.UsuarioId, req.Observaciones, req.OrdenId)
                });
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result2 = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result2;
            }
        });
        app.MapPost("/api/maquila/recepcion/cancelar", (CancelarRecepcionMaquilaRequestDTO req) =>
        {
            IResult Result = PermisosApi.Denegado("maqCancelarRecepcion");
            if (Result is not null)
            {
                return Result;
            }

            Result = UsuarioNoCoincide(req.UsuarioId);
            if (Result is not null)
            {
                return Result;
            }

            try
            {
                // CancelarRecepcion returns nothing, so success is an empty 200 and any exception
                // it throws becomes the 400 below.
                MaquilaPos.CancelarRecepcion(req.RecepcionId, req.UsuarioId, req.Motivo);
                return TypedResults.Ok();
            }
            catch (System.Exception exception)
            {
                ProjectData.SetProjectError(exception);
                System.Exception exception2 = exception;
                IResult Result2 = TypedResults.BadRequest(new ErrorResponseDTO
                {
                    Mensaje = exception2.Message
                });
                ProjectData.ClearProjectError();
                return Result2;
            }
        });
        // maquiladorId is optional and null is passed on unchanged; desde and hasta are
        // non-nullable DateTime query values and must be present and parseable.
        app.MapGet("/api/maquila/recepciones", (int? maquiladorId, string estatus, DateTime desde, DateTime hasta) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerRecepciones(maquiladorId, estatus, desde, hasta))));
        app.MapGet("/api/maquila/recepcion/{recepcionId}/detalle", (int recepcionId) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerDetalleRecepcion(recepcionId))));
        app.MapGet("/api/maquila/envios", (int? maquiladorId, DateTime desde, DateTime hasta) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerEnvios(maquiladorId, desde, hasta))));
        app.MapGet("/api/maquila/envio/{envioId}/detalle", (int envioId) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerDetalleEnvio(envioId))));
        // Without a maquiladorId query value, null reaches ObtenerSaldosMaquiladores.
        app.MapGet("/api/maquila/reporte-saldos", (int? maquiladorId) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerSaldosMaquiladores(maquiladorId))));
        app.MapGet("/api/maquila/reporte-rendimiento", (int? maquiladorId, int? articuloId, DateTime desde, DateTime hasta) => TypedResults.Ok(DataTableJson.AJson(MaquilaPos.ObtenerReporteRendimiento(maquiladorId, articuloId, desde, hasta))));
    }

    /// <summary>
    /// Returns null when the ids match, which lets the caller continue. Otherwise it builds a JSON
    /// 403 carrying a fixed message, with default serializer options and content type. Example:
    /// session user 7 and request UsuarioId 9 give a 403; 7 and 7 give null.
    /// </summary>
    private static IResult UsuarioNoCoincide(int usuarioId)
    {
        if (usuarioId == Sesion.UsuarioActualID)
        {
            return null;
        }

        return TypedResults.Json(new ErrorResponseDTO
        {
            Mensaje = "El usuario de la operacion no coincide con el de la sesion."
        }, (System.Text.Json.JsonSerializerOptions)null, null, 403);
    }
}
