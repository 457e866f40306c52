using System.Text.Json;
using Microsoft.VisualBasic;

namespace TELTAREL;

/// <summary>
/// Convierte campos "flexibles" del body JSON a texto, venga como cadena o como número.
///
/// El DTO declara el campo como <c>Object</c>, así que llega deserializado como <c>JsonElement</c>;
/// aquí se obtiene su texto sin importar si el cliente lo mandó como cadena, número o booleano.
/// Centralizarlo aquí evita repetir esta lógica en cada DTO que necesite un dato flexible.
/// </summary>
public static class JsonTextoFlexible
{
    /// <summary>
    /// Returns null for a null input and for a JSON null or undefined value. Otherwise it returns
    /// the value's text as the client sent it.
    /// </summary>
    public static string? ATexto(object? valor)
    {
        if (valor == null) return null;
        if (valor is string texto) return texto;
        if (valor is JsonElement elemento)
        {
            switch (elemento.ValueKind)
            {
                case JsonValueKind.Undefined:
                case JsonValueKind.Null:
                    return null;
                case JsonValueKind.String:
                    return elemento.GetString();
                case JsonValueKind.Number:
                    // The raw text keeps the number exactly as written. For example, 1.50 stays
                    // "1.50" and 007 is not reparsed.
                    return elemento.GetRawText();
                case JsonValueKind.True:
                    return "true";
                case JsonValueKind.False:
                    return "false";
                default:
                    // Objects and arrays come back as their raw JSON text, not as an error.
                    return elemento.GetRawText();
            }
        }
        // Any other CLR type falls back to its own ToString().
        return valor.ToString();
    }
}
