/*
 * Request body pairing an EmpleadoId with a TurnoId, effective from Desde.
 */
namespace TELTAREL;

public class AsignarTurnoRequestDTO
{
    public int EmpleadoId { get; set; }
    public int TurnoId { get; set; }
    public DateTime Desde { get; set; }
}
