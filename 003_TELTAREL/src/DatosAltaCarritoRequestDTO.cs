/*
 * Request body for adding an article to a cart, with quantity, optional unit and the lines the
 * cart already holds.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    public class DatosAltaCarritoRequestDTO
    {
        public int ArticuloId { get; set; }
        public int AlmacenId { get; set; }
        public decimal CantidadCapturada { get; set; }
        public int? UnidadId { get; set; }
        public List<LineaCarritoExistenteDTO>? LineasYaEnCarrito { get; set; }
    }
}
