/*
 * Request bodies for the timbrar, global-invoice, CFDI cancellation and CSD load calls. Each body
 * except the CSD load carries the acting UsuarioId.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    public class TimbrarDocumentoRequestDTO
    {
        public long DocumentoId { get; set; }
        public int UsuarioId { get; set; }
    }

    public class GenerarFacturaGlobalRequestDTO
    {
        public List<long>? TicketIds { get; set; }
        public int UsuarioId { get; set; }
    }

    public class CancelarCfdiRequestDTO
    {
        public long DocumentoId { get; set; }
        public string? Motivo { get; set; }
        public string? UuidSustitucion { get; set; }
        public int UsuarioId { get; set; }
    }

    public class CargarCsdRequestDTO
    {
        public int EmpresaId { get; set; }
        /// <summary>
        /// The certificate and key arrive as nullable Base64 text, with the key's password
        /// alongside.
        /// </summary>
        public string? CertificadoBase64 { get; set; }
        public string? LlaveBase64 { get; set; }
        public string? ContrasenaLlave { get; set; }
    }
}
