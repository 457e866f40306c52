// Los endpoints exigen códigos de permiso ESPECÍFICOS; basta con tener uno de los indicados.
// En un endpoint, colócalo ANTES de ejecutar la operación:
//
//     if (PermisosApi.Denegado("prodAlta") is IResult r) return r;
//
namespace TELTAREL;

public static class PermisosApi
{
    /// <summary>
    /// Returns null (allowed) as soon as any one of the codes is granted. With no codes passed, the
    /// result is always 403 with an empty requirement list.
    /// </summary>
    public static IResult? Denegado(params string[] permisos)
    {
        foreach (string permiso in permisos)
        {
            if (Sesion.TienePermiso(permiso))
                return null;
        }

        return Results.Json(new ErrorResponseDTO
        {
            Mensaje = "No tienes permiso para esta operacion. Se requiere: " + string.Join(" o ", permisos) + "."
        }, statusCode: StatusCodes.Status403Forbidden);
    }

    /// <summary>
    /// Código de permiso de un TRASPASO de inventario según la rama: "traEa" para la rama EA y
    /// "traMs" para cualquier otra, seguido de la operación (Alta, Modificacion, Baja, …).
    /// </summary>
    public static string PermisoTraspaso(string? rama, string operacion)
    {
        // Null or blank rama gives "traMs". Casing and surrounding spaces are ignored, so " ea "
        // gives "traEa". For example, ("ea", "Alta") gives "traEaAlta".
        string prefijo = string.Equals((rama ?? "").Trim(), "EA", StringComparison.OrdinalIgnoreCase) ? "traEa" : "traMs";
        return prefijo + operacion;
    }
}
