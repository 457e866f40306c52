/*
 * Request body naming a SucursalId and a Desde to Hasta date range.
 */
namespace TELTAREL;

public class CalcularJornadasRequestDTO
{
    public int SucursalId { get; set; }
    public DateTime Desde { get; set; }
    public DateTime Hasta { get; set; }
}
