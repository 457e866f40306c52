/*
 * Request body with only nullable fields, so a caller may omit any of them.
 */
namespace TELTAREL;

public class CorregirJornadaRequestDTO
{
    public DateTime? Entrada { get; set; }
    public DateTime? Salida { get; set; }
    public string? Estado { get; set; }
    public string? Motivo { get; set; }
}
