using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

public static class ConstanciaFiscalEndpoints
{
    public static void Mapear(WebApplication app)
    {
        // Resuelve el texto libre del "Regimen fiscal" de la constancia a la clave
        // SAT del catalogo. Responde 404 si no se resuelve.
        app.MapGet("/api/constancia-fiscal/resolver-clave-regimen",
            (string textoRegimen) =>
            {
                var clave = ConstanciaFiscalServerPos.ResolverClaveRegimen(textoRegimen);
                return clave is null
                    ? Results.NotFound()
                    : Results.Ok(new ClaveRegimenResponseDTO { Clave = clave });
            });
    }
}

public class ClaveRegimenResponseDTO
{
    public string? Clave { get; set; }
}
