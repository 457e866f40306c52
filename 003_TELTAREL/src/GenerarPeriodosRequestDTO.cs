/*
 * Request body giving a SucursalId and a Corte date.
 */
namespace TELTAREL;

public class GenerarPeriodosRequestDTO
{
    public int SucursalId { get; set; }
    public DateTime Corte { get; set; }
}
