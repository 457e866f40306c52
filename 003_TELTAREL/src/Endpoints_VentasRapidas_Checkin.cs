/*
 * Three check-in request bodies: one to start a check-in, one to capture a single point, one to
 * close it. Each is private fields behind plain get/set properties, with no validation or logic.
 * All three carry a UsuarioId. A value the caller leaves out stays at its type default: 0 for the
 * numbers and null for the strings.
 */
namespace TELTAREL
{
    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/checkin/iniciar.
    /// </summary>
    public class IniciarCheckinRequestDTO
    {
        #region Atributos

        private int _VehiculoId;
        private int _ChoferId;
        private int _SucursalId;
        /// <summary>
        /// Kilometraje is a decimal, so fractional readings are kept as sent. If it is not set it
        /// reads 0.
        /// </summary>
        private decimal _Kilometraje;
        private string _Observaciones;
        private int _UsuarioId;

        #endregion

        #region Propiedades

        public int VehiculoId { get => _VehiculoId; set => _VehiculoId = value; }
        public int ChoferId { get => _ChoferId; set => _ChoferId = value; }
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }
        public decimal Kilometraje { get => _Kilometraje; set => _Kilometraje = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        #endregion
    }

    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/checkin/punto/capturar.
    /// </summary>
    public class CapturarPuntoCheckinRequestDTO
    {
        #region Atributos

        /// <summary>
        /// The capture body has no CheckinId, so the point is addressed only through DetalleId.
        /// </summary>
        private int _DetalleId;
        /// <summary>
        /// Resultado is free text and no allowed values are checked here, so a null or empty result
        /// passes through unchanged.
        /// </summary>
        private string _Resultado;
        private string _Observaciones;
        private int _UsuarioId;

        #endregion

        #region Propiedades

        public int DetalleId { get => _DetalleId; set => _DetalleId = value; }
        public string Resultado { get => _Resultado; set => _Resultado = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        #endregion
    }

    /// <summary>
    /// Cuerpo del endpoint POST /api/flotillas/checkin/cerrar.
    /// </summary>
    public class CerrarCheckinRequestDTO
    {
        #region Atributos

        /// <summary>
        /// Closing names the check-in directly by CheckinId, unlike the capture body, which uses
        /// DetalleId.
        /// </summary>
        private int _CheckinId;
        private int _UsuarioId;

        #endregion

        #region Propiedades

        public int CheckinId { get => _CheckinId; set => _CheckinId = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }

        #endregion
    }
}
