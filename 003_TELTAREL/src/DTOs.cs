/*
 * Holds the input and output of a SAT catalog update: a direct URL goes in, and success, a
 * message, the loaded key count and a file URL come out.
 */
namespace TELTAREL
{
    public class ActualizarCatalogoSatRequestDTO
    {
        public string UrlDirecta { get; set; }
    }

    public class ActualizarCatalogoSatResponseDTO
    {
        public bool Exitoso { get; set; }
        public string Mensaje { get; set; }
        public int ClavesCargadas { get; set; }
        public string ArchivoUrl { get; set; }
    }
}
