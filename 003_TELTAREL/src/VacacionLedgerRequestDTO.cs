/*
 * Request and response bodies for consuming vacation days, with Dias as a decimal so fractional
 * days fit.
 */
namespace TELTAREL;

public class ConsumirVacacionesRequestDTO
{
    public int EmpleadoId { get; set; }
    public decimal Dias { get; set; }
    public DateTime Fecha { get; set; }
    /// <summary>
    /// Tipo is "GOCE" unless the caller sets another value.
    /// </summary>
    public string Tipo { get; set; } = "GOCE";
    public string? Observaciones { get; set; }
    public int VacacionEmpleadoId { get; set; }
}

public class DiasRestantesResponseDTO
{
    public decimal DiasSinAplicar { get; set; }
}
