/*
 * Holds the fields a client sends to cancel a sale document.
 */
namespace TELTAREL;

public class CancelarVentaRequestDTO
{
    public long DocumentoId { get; set; }
    public int UsuarioId { get; set; }
    public string Motivo { get; set; }
    public long? CajaSesionId { get; set; }
    public bool AjustarCorte { get; set; }
}
