/*
 * Request body naming a document, a cash session, the paying user and a list of payments.
 */
using System.Collections.Generic;
using TELTAREL;

namespace TELTAREL;

public class LiquidarTicketPendienteRequestDTO
{
    public long DocumentoId { get; set; }
    public long CajaSesionId { get; set; }
    public List<PagoDTO> Pagos { get; set; }
    public int UsuarioId { get; set; }
}
