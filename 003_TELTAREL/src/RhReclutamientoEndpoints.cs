/*
 * Registers minimal-API HTTP routes under /api/rh for recruitment data: skills, a question bank,
 * interviewers, position profiles with their assigned skills and questions, vacancies, and
 * interviews with one attached file. Every handler runs the same sequence. It asks
 * PermisosApi.Denegado for a refusal using one permission key and returns that result unchanged
 * when it is non-null. Otherwise it calls a static RhReclutamientoPos method and wraps the outcome
 * in 200 OK. Any exception from that call becomes 400 Bad Request with the exception message in
 * ErrorResponseDTO.
 */
using System;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using static Microsoft.AspNetCore.Http.Results;

namespace TELTAREL;

/// <summary>Reclutamiento y seleccion base: skills, banco de preguntas,
/// entrevistadores, perfil de puesto, vacantes y entrevistas.</summary>
public static class RhReclutamientoEndpoints
{
    /// <summary>
    /// Mapear only adds route definitions to the app, so the permission checks and data calls
    /// inside each lambda run per request, not when Mapear is called.
    /// </summary>
    public static void Mapear(WebApplication app)
    {
        // Both query parameters are optional. A missing filtro is passed on as "" and a missing
        // soloActivos as false, so by default the list is not restricted to active skills.
        app.MapGet("/api/rh/skills", (string? filtro, bool? soloActivos) =>
        {
            // A non-null result from Denegado is an already-built IResult for the refusal and is
            // returned as-is, skipping the try block. Skills use the "rhPerfilPuesto" key shared
            // with the position-profile routes rather than a key of their own.
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            // The catch takes every exception type, so validation errors thrown by
            // RhReclutamientoPos and unexpected failures both reach the client as 400 with
            // ex.Message.
            try { return Ok(RhReclutamientoPos.ListarSkills(filtro ?? "", soloActivos ?? false)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        // The JSON body binds to RhSkillDTO. Whether this inserts or updates is up to
        // GuardarSkill, and only the id it returns is sent back.
        app.MapPost("/api/rh/skills", (RhSkillDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarSkill(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/rh/preguntas", (string? filtro, bool? soloActivas) =>
        {
            var deny = PermisosApi.Denegado(["rhBancoPreguntas"]);
            if (deny != null) return deny;
            try { return Ok(RhReclutamientoPos.ListarPreguntas(filtro ?? "", soloActivas ?? false)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/preguntas", (RhPreguntaDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhBancoPreguntas"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarPregunta(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // Only an active-only flag is accepted here, with no text filter, and it defaults to
        // false.
        app.MapGet("/api/rh/entrevistadores", (bool? soloActivos) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevistadores"]);
            if (deny != null) return deny;
            try { return Ok(RhReclutamientoPos.ListarEntrevistadores(soloActivos ?? false)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/entrevistadores", (RhEntrevistadorDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevistadores"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarEntrevistador(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // puestoId is a required int, so a missing or non-numeric value fails parameter binding
        // and the framework answers 400 before this lambda or its catch runs.
        app.MapGet("/api/rh/puesto-perfil", (int puestoId) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            // ObtenerPerfil's result is wrapped in Ok whatever it is, so a position without a
            // profile is not turned into 404 here, unlike the archivo GET route.
            try { return Ok(RhReclutamientoPos.ObtenerPerfil(puestoId)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/puesto-perfil", (RhPuestoPerfilDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarPerfil(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/rh/puesto-skills", (int puestoId) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { return Ok(RhReclutamientoPos.ListarSkillsDePuesto(puestoId)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/puesto-skills", (RhPuestoSkillDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            // AsignarSkill receives the whole DTO, whereas the question assignment below unpacks
            // individual fields.
            try { RhReclutamientoPos.AsignarSkill(dto); return Ok(); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        // Removal is a POST that takes puestoId and skillId from the query string, not from a
        // body.
        app.MapPost("/api/rh/puesto-skills/quitar", (int puestoId, int skillId) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { RhReclutamientoPos.QuitarSkill(puestoId, skillId); return Ok(); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        app.MapGet("/api/rh/puesto-preguntas", (int puestoId) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { return Ok(RhReclutamientoPos.ListarPreguntasDePuesto(puestoId)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/puesto-preguntas", (RhPuestoPreguntaDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            // Only PuestoId, PreguntaId and Orden are forwarded, so any other field of
            // RhPuestoPreguntaDTO is ignored by this route.
            try { RhReclutamientoPos.AsignarPregunta(dto.PuestoId, dto.PreguntaId, dto.Orden); return Ok(); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/puesto-preguntas/quitar", (int puestoId, int preguntaId) =>
        {
            var deny = PermisosApi.Denegado(["rhPerfilPuesto"]);
            if (deny != null) return deny;
            try { RhReclutamientoPos.QuitarPregunta(puestoId, preguntaId); return Ok(); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // --- Vacantes ---
        app.MapGet("/api/rh/vacantes", (bool? soloAbiertas, DateTime? desde, DateTime? hasta) =>
        {
            var deny = PermisosApi.Denegado(["rhVacantes"]);
            if (deny != null) return deny;
            // soloAbiertas defaults to true, unlike the catalogue lists above. A missing desde or
            // hasta is passed as null, so date-range handling is left to ListarVacantes.
            try { return Ok(RhReclutamientoPos.ListarVacantes(soloAbiertas ?? true, desde, hasta)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/vacantes", (RhVacanteDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhVacantes"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarVacante(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });

        // --- Entrevistas ---
        app.MapGet("/api/rh/entrevistas", (int? vacanteId, string? filtro, bool? soloActivas) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevista"]);
            if (deny != null) return deny;
            // Missing values become 0, "" and true. For example, GET /api/rh/entrevistas with no
            // query calls ListarEntrevistas(0, "", true).
            try { return Ok(RhReclutamientoPos.ListarEntrevistas(vacanteId ?? 0, filtro ?? "", soloActivas ?? true)); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapPost("/api/rh/entrevistas", (RhEntrevistaDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevista"]);
            if (deny != null) return deny;
            try { return Ok(new IdResponseDTO { Id = RhReclutamientoPos.GuardarEntrevista(dto) }); }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        // The {id:int} constraint keeps a non-integer segment from matching this route at all. The
        // file content arrives base64-encoded in the JSON body.
        app.MapPost("/api/rh/entrevistas/{id:int}/archivo", (int id, ArchivoEntrevistaDTO dto) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevista"]);
            if (deny != null) return deny;
            try
            {
                // A null ContenidoBase64 becomes "", which decodes to an empty array and is stored
                // as an empty file. Malformed base64 throws FormatException, which the catch turns
                // into 400. Nombre is passed through unchecked.
                RhReclutamientoPos.GuardarArchivo(id, dto.Nombre, Convert.FromBase64String(dto.ContenidoBase64 ?? ""));
                return Ok();
            }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
        app.MapGet("/api/rh/entrevistas/{id:int}/archivo", (int id) =>
        {
            var deny = PermisosApi.Denegado(["rhEntrevista"]);
            if (deny != null) return deny;
            try
            {
                // ObtenerArchivo returns null when there is no file, and that case is reported as
                // 404.
                var bytes = RhReclutamientoPos.ObtenerArchivo(id);
                if (bytes == null) return NotFound();
                // The bytes are re-encoded into the same DTO type used for upload, but only
                // ContenidoBase64 is filled, so Nombre is not returned. A stored empty array still
                // yields 200 with an empty string.
                return Ok(new ArchivoEntrevistaDTO { ContenidoBase64 = Convert.ToBase64String(bytes) });
            }
            catch (Exception ex) { return BadRequest(new ErrorResponseDTO { Mensaje = ex.Message }); }
        });
    }
}
