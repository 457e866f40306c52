using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

/// <summary>Rutas de la importación desde el checador.</summary>
public static class ImportacionChecadorEndpoints
{
    // Todas las rutas se protegen con el permiso de Sesión "impChecador".
    private static IResult SinPermiso() => Results.BadRequest(new ErrorResponseDTO
    {
        Mensaje = "No tienes permiso para importar desde Checador."
    });

    public static void Mapear(WebApplication app)
    {
        // CONFIGURACIÓN DE CONEXIÓN
        app.MapGet("/api/importaciones/checador/conexion", () =>
            Sesion.TienePermiso("impChecador")
                ? Results.Ok(ImportacionChecadorPos.ObtenerConexionChecador())
                : SinPermiso());

        app.MapPost("/api/importaciones/checador/conexion/guardar", (ConexionChecadorDTO dto) =>
        {
            if (!Sesion.TienePermiso("impChecador")) return SinPermiso();
            ImportacionChecadorPos.GuardarConexionChecador(dto);
            return Results.Ok();
        });

        // PROBAR CONEXIÓN: se prueba el objeto que manda el front, aunque todavía no se haya guardado.
        app.MapPost("/api/importaciones/checador/probar-conexion", (ConexionChecadorDTO dto) =>
            Sesion.TienePermiso("impChecador")
                ? Results.Ok(ImportacionChecadorPos.ProbarConexion(dto))
                : SinPermiso());

        // ANALIZAR: auditoría del checador de origen en una sola llamada.
        app.MapGet("/api/importaciones/checador/analizar", () =>
            Sesion.TienePermiso("impChecador")
                ? Results.Ok(ImportacionChecadorPos.Analizar())
                : SinPermiso());

        // IMPORTAR: `opciones` es OPCIONAL; si no llega body se usa una instancia vacía.
        app.MapPost("/api/importaciones/checador/importar", (OpcionesImportacionChecadorDTO? opciones) =>
            Sesion.TienePermiso("impChecador")
                ? Results.Ok(CopiaChecadorPos.Importar(opciones ?? new OpcionesImportacionChecadorDTO()))
                : SinPermiso());
    }
}
