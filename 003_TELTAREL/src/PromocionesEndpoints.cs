/*
 * Request bodies for the promotions routes; each pairs an owning id, EmpresaId or PromocionId,
 * with the object to save, and EvaluarPromocionesRequestDTO carries a context plus cart lines.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    public class GuardarPromocionRequestDTO
    {
        public int EmpresaId { get; set; }
        public PromocionInfo Promocion { get; set; }
    }

    public class GuardarCondicionPromocionRequestDTO
    {
        public int PromocionId { get; set; }
        public CondicionPromocionInfo Condicion { get; set; }
    }

    public class GuardarPremioPromocionRequestDTO
    {
        public int PromocionId { get; set; }
        public PremioPromocionInfo Premio { get; set; }
    }

    /// <summary>
    /// Lleva and Paga are decimal, so the type does not restrict them to whole quantities, and the
    /// request names a single ArticuloId.
    /// </summary>
    public class CrearNxMRequestDTO
    {
        public int EmpresaId { get; set; }
        public PromocionInfo Promocion { get; set; }
        public int ArticuloId { get; set; }
        public decimal Lleva { get; set; }
        public decimal Paga { get; set; }
    }

    public class EvaluarPromocionesRequestDTO
    {
        public int EmpresaId { get; set; }
        public ContextoPromocionDTO Contexto { get; set; }
        public List<LineaCarritoPromoDTO> Lineas { get; set; }
    }
}
