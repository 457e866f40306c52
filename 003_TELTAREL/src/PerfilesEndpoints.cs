/*
 * Registers the HTTP routes for listing and saving profiles and per-user permissions, along with
 * the request and response types those routes bind from JSON. Every route first checks one session
 * permission key: "sisPerfiles" for profile routes and "permisos" for user-permission routes. A
 * failed check returns 403 with an ErrorResponseDTO. Reads pass the DataTable from PerfilesPos
 * through DataTableJson.AJson. Saves first ask NivelSistemaPos for a refusal reason, then call
 * PerfilesPos, and turn any exception thrown by that call into a 400 carrying its message.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using TELTAREL;

namespace TELTAREL
{
    /// <summary>
    /// Body of POST /api/perfiles/guardar: Id, EsAdministrador and Permisos go to the refusal
    /// check, then all seven fields go to PerfilesPos.GuardarPerfil.
    /// </summary>
    public class GuardarPerfilRequestDTO
    {
        private int _Id;
        public int Id { get => _Id; set => _Id = value; }

        private string _Codigo;
        public string Codigo { get => _Codigo; set => _Codigo = value; }

        private string _Descripcion;
        public string Descripcion { get => _Descripcion; set => _Descripcion = value; }

        private string _PantallaInicio;
        public string PantallaInicio { get => _PantallaInicio; set => _PantallaInicio = value; }

        private bool _EsAdministrador;
        public bool EsAdministrador { get => _EsAdministrador; set => _EsAdministrador = value; }

        private bool _Activo;
        public bool Activo { get => _Activo; set => _Activo = value; }

        private List<PermisoFormularioInfo> _Permisos;
        public List<PermisoFormularioInfo> Permisos { get => _Permisos; set => _Permisos = value; }

        public GuardarPerfilRequestDTO() : base()
        {
        }
    }

    /// <summary>
    /// Id and Duplicado are copied from Item1 and Item2 of the tuple that PerfilesPos.GuardarPerfil
    /// returns.
    /// </summary>
    public class GuardarPerfilResponseDTO
    {
        private int _Id;
        public int Id { get => _Id; set => _Id = value; }

        private bool _Duplicado;
        public bool Duplicado { get => _Duplicado; set => _Duplicado = value; }

        public GuardarPerfilResponseDTO() : base()
        {
        }
    }

    /// <summary>
    /// Body of POST /api/permisos/usuario/guardar: both fields go to the refusal check first, then
    /// to PerfilesPos.GuardarPermisosUsuario.
    /// </summary>
    public class GuardarPermisosUsuarioRequestDTO
    {
        private int _UsuarioId;
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        private List<PermisoFormularioInfo> _Permisos;
        public List<PermisoFormularioInfo> Permisos { get => _Permisos; set => _Permisos = value; }

        public GuardarPermisosUsuarioRequestDTO() : base()
        {
        }
    }

    public static class PerfilesEndpoints
    {
        /// <summary>
        /// Shared 403 reply for the three profile routes, so a denial reads the same on each.
        /// </summary>
        private static IResult SinPermisoPerfiles()
        {
            return Results.Json(new ErrorResponseDTO { Mensaje = "No tienes permiso para administrar perfiles." }, statusCode: 403);
        }

        /// <summary>
        /// 403 reply for the two routes guarded by the "permisos" key rather than "sisPerfiles".
        /// </summary>
        private static IResult SinPermisoPermisos()
        {
            return Results.Json(new ErrorResponseDTO { Mensaje = "No tienes permiso para administrar permisos de usuario." }, statusCode: 403);
        }

        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/perfiles", () =>
            {
                if (!Sesion.TienePermiso("sisPerfiles"))
                    return SinPermisoPerfiles();
                return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerPerfiles()));
            });

            app.MapGet("/api/perfiles/{perfilId}/formularios", (int perfilId) =>
            {
                if (!Sesion.TienePermiso("sisPerfiles"))
                    return SinPermisoPerfiles();
                return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerFormulariosDePerfil(perfilId)));
            });

            app.MapPost("/api/perfiles/guardar", (GuardarPerfilRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("sisPerfiles"))
                    return SinPermisoPerfiles();
                // A non-null string is the reason for refusal and becomes the 403 message, while
                // null lets the save proceed. This call sits outside the try, so an exception here
                // is not turned into a 400.
                string motivo = NivelSistemaPos.MotivoParaNoGuardarPerfil(req.Id, req.EsAdministrador, req.Permisos);
                if (motivo != null)
                    return Results.Json(new ErrorResponseDTO { Mensaje = motivo }, statusCode: 403);
                try
                {
                    var resultado = PerfilesPos.GuardarPerfil(req.Id, req.Codigo, req.Descripcion,
                        req.PantallaInicio, req.EsAdministrador, req.Activo, req.Permisos);
                    // The reply is 200 whatever Duplicado holds, so the client must read that flag
                    // to learn the outcome.
                    return Results.Ok(new GuardarPerfilResponseDTO { Id = resultado.Item1, Duplicado = resultado.Item2 });
                }
                catch (Exception ex)
                {
                    // Only the exception's Message reaches the client, as a 400 body.
                    return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                }
            });

            // A usuarioId that does not parse as an int fails route binding before this handler
            // runs.
            app.MapGet("/api/permisos/usuario/{usuarioId}", (int usuarioId) =>
            {
                if (!Sesion.TienePermiso("permisos"))
                    return SinPermisoPermisos();
                return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerPermisosDeUsuario(usuarioId)));
            });

            app.MapPost("/api/permisos/usuario/guardar", (GuardarPermisosUsuarioRequestDTO req) =>
            {
                if (!Sesion.TienePermiso("permisos"))
                    return SinPermisoPermisos();
                // Same refusal pattern as the profile save: null continues, any text is sent back
                // as a 403.
                string motivo = NivelSistemaPos.MotivoParaNoGuardarPermisosUsuario(req.UsuarioId, req.Permisos);
                if (motivo != null)
                    return Results.Json(new ErrorResponseDTO { Mensaje = motivo }, statusCode: 403);
                try
                {
                    PerfilesPos.GuardarPermisosUsuario(req.UsuarioId, req.Permisos);
                    // Success returns an empty 200, since there is nothing to echo back.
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
