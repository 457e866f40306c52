/*
 * Request bodies to register a workshop order, cancel one, or change its status. They are plain
 * field-backed properties with no validation. Only the register body has a constructor, which
 * presets AplicarInmediato to true. The nullable ids (ChoferId, ProveedorId, TallerExternoId,
 * EmbarqueId) let an absent value be told apart from 0, while the plain int ids default to 0.
 * Cancelling and changing status both address the order by OrdenId and carry a Motivo.
 */
using System.Collections.Generic;

namespace TELTAREL
{
    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/ordenes-taller/registrar.
    /// "aplicarInmediato" (por omisión verdadero) decide si se aplica la orden de
    /// una vez o si se guarda como pendiente. "tallerExternoId" identifica a un
    /// taller externo; "embarqueId" asocia la orden a un embarque.
    /// </summary>
    public class RegistrarOrdenTallerRequestDTO
    {
        #region Atributos

        private int _VehiculoId;
        private int? _ChoferId;
        private int _SucursalId;
        private int _AlmacenRefaccionesId;
        private decimal _Kilometraje;
        private string _DescripcionServicio;
        /// <summary>
        /// Lineas stays null unless it is set, because the constructor does not create an empty
        /// list. Consumers therefore see null, not an empty collection, for a body built without
        /// lines.
        /// </summary>
        private List<LineaOrdenTallerDTO> _Lineas;
        private string _Observaciones;
        private int _UsuarioId;
        private int? _ProveedorId;
        /// <summary>
        /// CostoServicioExterno is a non-nullable decimal. When absent it reads 0, which cannot be
        /// told apart from an explicit zero cost, unlike the nullable ProveedorId beside it.
        /// </summary>
        private decimal _CostoServicioExterno;
        private bool _AplicarInmediato;
        private int? _TallerExternoId;
        private int? _EmbarqueId;

        #endregion

        #region Constructor

        /// <summary>
        /// Any instance made through this parameterless constructor starts with AplicarInmediato
        /// true. Leaving the flag out keeps that value, and setting the property to false
        /// afterwards replaces it.
        /// </summary>
        public RegistrarOrdenTallerRequestDTO()
        {
            _AplicarInmediato = true;
        }

        #endregion

        #region Propiedades

        public int VehiculoId { get => _VehiculoId; set => _VehiculoId = value; }
        public int? ChoferId { get => _ChoferId; set => _ChoferId = value; }
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }
        public int AlmacenRefaccionesId { get => _AlmacenRefaccionesId; set => _AlmacenRefaccionesId = value; }
        public decimal Kilometraje { get => _Kilometraje; set => _Kilometraje = value; }
        public string DescripcionServicio { get => _DescripcionServicio; set => _DescripcionServicio = value; }
        public List<LineaOrdenTallerDTO> Lineas { get => _Lineas; set => _Lineas = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public int? ProveedorId { get => _ProveedorId; set => _ProveedorId = value; }
        public decimal CostoServicioExterno { get => _CostoServicioExterno; set => _CostoServicioExterno = value; }
        public bool AplicarInmediato { get => _AplicarInmediato; set => _AplicarInmediato = value; }
        public int? TallerExternoId { get => _TallerExternoId; set => _TallerExternoId = value; }
        public int? EmbarqueId { get => _EmbarqueId; set => _EmbarqueId = value; }

        #endregion
    }

    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/ordenes-taller/cancelar.
    /// </summary>
    public class CancelarOrdenTallerRequestDTO
    {
        #region Atributos

        /// <summary>
        /// Cancelling carries only the order id, the acting user and a free-text Motivo. No target
        /// status is included here.
        /// </summary>
        private int _OrdenId;
        private int _UsuarioId;
        private string _Motivo;

        #endregion

        #region Propiedades

        public int OrdenId { get => _OrdenId; set => _OrdenId = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public string Motivo { get => _Motivo; set => _Motivo = value; }

        #endregion
    }

    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/ordenes-taller/estatus.
    /// </summary>
    public class EstatusOrdenTallerRequestDTO
    {
        #region Atributos

        private int _OrdenId;
        /// <summary>
        /// NuevoEstatus is free text and no set of allowed statuses is checked in this class.
        /// Motivo beside it is also optional, so both can arrive null.
        /// </summary>
        private string _NuevoEstatus;
        private int _UsuarioId;
        private string _Motivo;

        #endregion

        #region Propiedades

        public int OrdenId { get => _OrdenId; set => _OrdenId = value; }
        public string NuevoEstatus { get => _NuevoEstatus; set => _NuevoEstatus = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public string Motivo { get => _Motivo; set => _Motivo = value; }

        #endregion
    }
}
