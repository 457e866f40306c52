/*
 * Request body for a parts order to a supplier, as plain properties over private fields with no
 * validation. Lineas stays null until set. OrdenTallerId is nullable, so an order with no workshop
 * link is null rather than 0. SucursalId, AlmacenRefaccionesId and ProveedorId are plain ints that
 * default to 0.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/pedidos/registrar.
    /// Pedido de refacciones a proveedor, opcionalmente enlazado a una orden de
    /// taller mediante <c>ordenTallerId</c>.
    /// </summary>
    public class PedidoRefaccionesRequestDTO
    {
        #region Atributos

        private int _SucursalId;
        private int _AlmacenRefaccionesId;
        private int _ProveedorId;
        private List<LineaCompraDTO> _Lineas;
        private string _Observaciones;
        private int _UsuarioId;
        private int? _OrdenTallerId;

        #endregion

        #region Propiedades

        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }
        public int AlmacenRefaccionesId { get => _AlmacenRefaccionesId; set => _AlmacenRefaccionesId = value; }
        public int ProveedorId { get => _ProveedorId; set => _ProveedorId = value; }
        public List<LineaCompraDTO> Lineas { get => _Lineas; set => _Lineas = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public int? OrdenTallerId { get => _OrdenTallerId; set => _OrdenTallerId = value; }

        #endregion
    }
}
