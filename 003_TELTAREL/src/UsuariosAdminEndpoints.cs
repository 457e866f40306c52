/*
 * Exposes the user administration API. Read routes return the user grid, the employees that can be
 * linked to a user, and a user's branches with roles and warehouse access; one POST route saves a
 * user. Each route checks the session permission frmUsuarios before doing anything else and
 * answers with a 403 JSON error when it is missing.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    /// <summary>API Administrador de usuarios (aperturaVentanas frmUsuarios).</summary>
    public static class UsuariosAdminEndpoints
    {
        /// <summary>
        /// Builds the shared 403 reply with an ErrorResponseDTO body, so the client receives a
        /// readable message instead of an empty status.
        /// </summary>
        private static IResult SinPermisoUsuarios() =>
            Results.Json(
                new ErrorResponseDTO { Mensaje = "No tienes permiso para administrar usuarios." },
                statusCode: StatusCodes.Status403Forbidden);

        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/usuarios-admin/grid", () =>
            {
                if (!Sesion.TienePermiso("frmUsuarios")) return SinPermisoUsuarios();
                return Results.Ok(DataTableJson.AJson(UsuariosPos.ObtenerGrid()));
            });

            app.MapGet("/api/usuarios-admin/empleados-ligables", () =>
            {
                if (!Sesion.TienePermiso("frmUsuarios")) return SinPermisoUsuarios();
                return Results.Ok(UsuariosPos.ObtenerEmpleadosParaUsuario());
            });

            // usuarioId is bound from the route segment.
            app.MapGet("/api/usuarios-admin/{usuarioId}/sucursales-roles", (int usuarioId) =>
            {
                if (!Sesion.TienePermiso("frmUsuarios")) return SinPermisoUsuarios();
                return Results.Ok(UsuariosPos.ObtenerSucursalesConRol(usuarioId));
            });

            app.MapGet("/api/usuarios-admin/{usuarioId}/almacenes-acceso", (int usuarioId) =>
            {
                if (!Sesion.TienePermiso("frmUsuarios")) return SinPermisoUsuarios();
                return Results.Ok(UsuariosPos.ObtenerAlmacenesConAcceso(usuarioId));
            });

            // Only this route catches exceptions, turning them into a 400 carrying the message. On
            // success it returns the id reported by GuardarUsuario.
            app.MapPost("/api/usuarios-admin/guardar", (UsuarioGuardarDTO dto) =>
            {
                if (!Sesion.TienePermiso("frmUsuarios")) return SinPermisoUsuarios();
                try
                {
                    int id = UsuariosPos.GuardarUsuario(dto);
                    return Results.Ok(new GuardarCatalogoSimpleResponseDTO { Id = id });
                }
                catch (System.Exception ex)
                {
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });
        }
    }
}
