/*
 * Registers the cloud-backup administration HTTP routes, each a thin handler that calls into
 * RespaldoNubePos and wraps its result in an HTTP response. Every route except ejecutar-local
 * first checks the session's 'bdConfig' permission. Denied calls get 400 with an ErrorResponseDTO,
 * but the aviso route answers 200 instead. Backup and connection-test actions answer 200 even when
 * they fail, so clients must read Exito and Mensaje. Mapear must run on the WebApplication during
 * startup for any of these routes to exist.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Routing;
using global::System;
using global::System.Runtime.CompilerServices;
using global::Microsoft.VisualBasic.CompilerServices;

namespace TELTAREL
{
    /// <summary>
    /// Marked as a Visual Basic standard module, so all members are static and the class is used
    /// without an instance.
    /// </summary>
    [StandardModule]
	public sealed class RespaldoNubeEndpoints
	{
        // Respuesta consistente cuando el usuario no tiene el permiso 'bdConfig'
		private static IResult SinPermisoBdConfig()
		{
			// Uses 400 rather than 401 or 403, so clients can only tell a denial from other errors
			// by the message.
			return Microsoft.AspNetCore.Http.Results.BadRequest<ErrorResponseDTO>(new ErrorResponseDTO
			{
				Mensaje = "No tienes permiso para administrar la base de datos."
			});
		}

        /// <summary>
        /// Maps eight routes and re-evaluates the permission on every request rather than once at
        /// registration.
        /// </summary>
        public static void Mapear(WebApplication app)
		{
			EndpointRouteBuilderExtensions.MapGet(app, "/api/admin/respaldo-nube/config", () =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					result = Microsoft.AspNetCore.Http.Results.Ok(RespaldoNubePos.ObtenerConfig());
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapPost(app, "/api/admin/respaldo-nube/config", (RespaldoNubePos.RespaldoNubeConfigDTO req) =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					IResult result2;
					try
					{
						// Any exception thrown while saving becomes a 400 whose Mensaje is the
						// exception's message; success returns 200 with no body.
						RespaldoNubePos.GuardarConfig(req);
						result2 = Microsoft.AspNetCore.Http.Results.Ok(null);
					}
					catch (Exception ex)
					{
						// SetProjectError and ClearProjectError keep the Visual Basic Err state in
						// step with the caught exception.
						ProjectData.SetProjectError(ex);
						Exception ex2 = ex;
						result2 = Microsoft.AspNetCore.Http.Results.BadRequest<ErrorResponseDTO>(new ErrorResponseDTO
						{
							Mensaje = ex2.Message
						});
						ProjectData.ClearProjectError();
					}
					result = result2;
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapGet(app, "/api/admin/respaldo-nube/estado", () =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					result = Microsoft.AspNetCore.Http.Results.Ok(RespaldoNubePos.ConsultarEstado("", ""));
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapPost(app, "/api/admin/respaldo-nube/probar", (RespaldoNubePos.RespaldoNubeConfigDTO req) =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					string texto = "";
					// The message comes back through the ref argument; a failed test still yields
					// 200 with Exito false.
					bool exito = RespaldoNubePos.ProbarConexion(req, ref texto);
					result = Microsoft.AspNetCore.Http.Results.Ok(new RespaldoNubePos.RespaldoNubeAccionResponseDTO
					{
						Exito = exito,
						Mensaje = texto
					});
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapPost(app, "/api/admin/respaldo-nube/ejecutar", () =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					string texto = "";
					// Like probar, a failed generation or upload is reported only through Exito
					// and Mensaje, never through the status code.
					bool exito = RespaldoNubePos.GenerarYSubirRespaldo(ref texto);
					result = Microsoft.AspNetCore.Http.Results.Ok(new RespaldoNubePos.RespaldoNubeAccionResponseDTO
					{
						Exito = exito,
						Mensaje = texto
					});
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapPost(app, "/api/admin/respaldo-nube/ejecutar-local", (HttpContext ctx) =>
			{
				IPAddress remoteIpAddress = ctx.Connection.RemoteIpAddress;
				IResult result;
				// Instead of a permission check, this route accepts only loopback callers; a null
				// remote address counts as non-local, and the 404 makes the route look absent to
				// others.
				if (remoteIpAddress == null || !IPAddress.IsLoopback(remoteIpAddress))
				{
					result = Microsoft.AspNetCore.Http.Results.NotFound(null);
				}
				else
				{
					string texto = "";
					bool exito = RespaldoNubePos.EjecutarRespaldo("MANUAL", "", ref texto);
					result = Microsoft.AspNetCore.Http.Results.Ok(new RespaldoNubePos.RespaldoNubeAccionResponseDTO
					{
						Exito = exito,
						Mensaje = texto
					});
				}
				return result;
			});
			EndpointRouteBuilderExtensions.MapGet(app, "/api/admin/respaldo-nube/bitacora", (DateTime? desde, DateTime? hasta) =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					result = RespaldoNubeEndpoints.SinPermisoBdConfig();
				}
				else
				{
					// Each bound defaults on its own: with no parameters the range runs from
					// midnight 30 days ago to midnight today, and passing only desde keeps hasta
					// at today.
					DateTime dateTime = desde.HasValue ? desde.GetValueOrDefault() : DateTime.Today.AddDays(-30.0);
					DateTime dateTime2 = hasta.HasValue ? hasta.GetValueOrDefault() : DateTime.Today;
					// The DataTable from the log query is converted to JSON before being returned.
					result = Microsoft.AspNetCore.Http.Results.Ok(DataTableJson.AJson(RespaldoNubePos.ObtenerBitacoraRespaldos(dateTime, dateTime2)));
				}
				return result;
			});
			// Aviso de la campana del menu: sin el permiso bdConfig devuelve un aviso vacio
			// en lugar de un error.
			EndpointRouteBuilderExtensions.MapGet(app, "/api/admin/respaldo-nube/aviso", () =>
			{
				IResult result;
				if (!Sesion.TienePermiso("bdConfig"))
				{
					// Sending a default-constructed aviso lets the menu bell render nothing
					// without handling an error.
					result = Microsoft.AspNetCore.Http.Results.Ok(new RespaldoNubePos.RespaldoNubeAvisoDTO());
				}
				else
				{
					result = Microsoft.AspNetCore.Http.Results.Ok(RespaldoNubePos.ObtenerAviso());
				}
				return result;
			});
		}
	}
}
