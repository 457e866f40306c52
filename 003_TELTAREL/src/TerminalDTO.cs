/*
 * Defines the JSON body shapes that the terminal endpoints bind for charging, linking a charge to
 * a document, provider credentials and terminal configuration.
 */
namespace TELTAREL
{
    public class CobrarTerminalRequestDTO
    {
        public int TerminalId { get; set; }
        public decimal Importe { get; set; }
        /// <summary>
        /// The initializer holds when the property is omitted from the JSON, so a charge without a
        /// tip sends 0.
        /// </summary>
        public decimal Propina { get; set; } = 0;
        public string Referencia { get; set; } = "";
        public long? CajaSesionId { get; set; }
        /// <summary>Usuario operador (POS). Debe coincidir con la sesión.</summary>
        public int UsuarioId { get; set; }
    }

    public class AmarrarCobroRequestDTO
    {
        public long CobroId { get; set; }
        public long DocumentoId { get; set; }
    }

    public class CredencialesTerminalDTO
    {
        public string Proveedor { get; set; } = "";
        public string Token { get; set; } = "";
        public string WebhookUrl { get; set; } = "";
        public bool Activo { get; set; } = true;
        public bool TieneToken { get; set; }
    }

    public class ConfigurarTerminalRequestDTO
    {
        public int TerminalId { get; set; }
        /// <summary>
        /// A configuration request that omits the provider binds as MANUAL rather than null.
        /// </summary>
        public string Proveedor { get; set; } = "MANUAL";
        public string SerialPos { get; set; } = "";
    }
}
