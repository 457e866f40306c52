/*
 * Declares the request and result data carriers for cash register (caja) operations: saving a
 * register's configuration, opening it, auditing a cut, closing sessions automatically, closing a
 * session by hand, and recording manual movements. Each type keeps private backing fields behind
 * public get/set properties with no validation or logic. Any checks on ranges, required values or
 * formats therefore fall to the code that fills or reads these objects.
 */
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace TELTAREL
{
    /// <summary>Guardar una caja.</summary>
    public class GuardarCajaRequestDTO
    {
        /// <summary>
        /// Every field here is a plain value or string with no defaults set, so an unset request
        /// arrives with zeros, false flags and null strings.
        /// </summary>
        int _Id;
        int _SucursalId;
        string _Codigo;
        string _Descripcion;
        /// <summary>
        /// Nullable, unlike SucursalId, so a request can leave the currency unassigned instead of
        /// sending an id of 0.
        /// </summary>
        int? _MonedaId;
        /// <summary>
        /// Nothing here ties EfectivoPermitido to EfectivoMinimo, so a minimum above the permitted
        /// amount is accepted as is.
        /// </summary>
        decimal _EfectivoPermitido;
        decimal _EfectivoMinimo;
        bool _Activo;
        bool _AceptaCobranzaCxC;
        bool _AceptaDevoluciones;
        bool _AceptaGastos;
        bool _AceptaPagoProveedores;
        int? _AlmacenId;
        bool _UsaBascula;
        bool _Cobra;
        bool _VendeACredito;
        bool _ExigeAutorizacionCambioPrecio;
        bool _RecordatorioRetiroActivo;
        /// <summary>
        /// Holds a monetary threshold next to the reminder flags. It is kept even when
        /// RecordatorioRetiroActivo is false, because nothing clears it.
        /// </summary>
        decimal _RecordatorioRetiroMonto;
        bool _RecordatorioRetiroRestrictivo;
        string _PagareBeneficiario;
        string _Grupo;
        string _ImpresoraTickets;
        bool _ModoRapido;
        bool _SoloEfectivo;
        bool _AutoApertura;
        bool _AutoCierre;
        /// <summary>
        /// Held as text and never parsed in this class, so any time format must be checked by the
        /// consumer.
        /// </summary>
        string _HoraAutoCierre;
        decimal _FondoFijo;
        /// <summary>
        /// An int whose default is 0 when the caller omits it, and no minimum is imposed here.
        /// </summary>
        int _AnchoTicket;
        bool _ModoKiosco;

        public int Id { get => _Id; set => _Id = value; }
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }
        public string Codigo { get => _Codigo; set => _Codigo = value; }
        public string Descripcion { get => _Descripcion; set => _Descripcion = value; }
        public int? MonedaId { get => _MonedaId; set => _MonedaId = value; }
        public decimal EfectivoPermitido { get => _EfectivoPermitido; set => _EfectivoPermitido = value; }
        public decimal EfectivoMinimo { get => _EfectivoMinimo; set => _EfectivoMinimo = value; }
        public bool Activo { get => _Activo; set => _Activo = value; }
        public bool AceptaCobranzaCxC { get => _AceptaCobranzaCxC; set => _AceptaCobranzaCxC = value; }
        public bool AceptaDevoluciones { get => _AceptaDevoluciones; set => _AceptaDevoluciones = value; }
        public bool AceptaGastos { get => _AceptaGastos; set => _AceptaGastos = value; }
        public bool AceptaPagoProveedores { get => _AceptaPagoProveedores; set => _AceptaPagoProveedores = value; }
        public int? AlmacenId { get => _AlmacenId; set => _AlmacenId = value; }
        public bool UsaBascula { get => _UsaBascula; set => _UsaBascula = value; }
        public bool Cobra { get => _Cobra; set => _Cobra = value; }
        public bool VendeACredito { get => _VendeACredito; set => _VendeACredito = value; }
        public bool ExigeAutorizacionCambioPrecio { get => _ExigeAutorizacionCambioPrecio; set => _ExigeAutorizacionCambioPrecio = value; }
        public bool RecordatorioRetiroActivo { get => _RecordatorioRetiroActivo; set => _RecordatorioRetiroActivo = value; }
        public decimal RecordatorioRetiroMonto { get => _RecordatorioRetiroMonto; set => _RecordatorioRetiroMonto = value; }
        public bool RecordatorioRetiroRestrictivo { get => _RecordatorioRetiroRestrictivo; set => _RecordatorioRetiroRestrictivo = value; }
        public string PagareBeneficiario { get => _PagareBeneficiario; set => _PagareBeneficiario = value; }
        public string Grupo { get => _Grupo; set => _Grupo = value; }
        public string ImpresoraTickets { get => _ImpresoraTickets; set => _ImpresoraTickets = value; }
        public bool ModoRapido { get => _ModoRapido; set => _ModoRapido = value; }
        public bool SoloEfectivo { get => _SoloEfectivo; set => _SoloEfectivo = value; }
        public bool AutoApertura { get => _AutoApertura; set => _AutoApertura = value; }
        public bool AutoCierre { get => _AutoCierre; set => _AutoCierre = value; }
        public string HoraAutoCierre { get => _HoraAutoCierre; set => _HoraAutoCierre = value; }
        public decimal FondoFijo { get => _FondoFijo; set => _FondoFijo = value; }
        public int AnchoTicket { get => _AnchoTicket; set => _AnchoTicket = value; }
        public bool ModoKiosco { get => _ModoKiosco; set => _ModoKiosco = value; }
    }

    /// <summary>
    /// Pairs the resulting caja Id with a Duplicado flag, so the caller can tell a duplicate
    /// outcome apart from a normal save.
    /// </summary>
    public class GuardarCajaResponseDTO
    {
        int _Id;
        bool _Duplicado;
        public int Id { get => _Id; set => _Id = value; }
        public bool Duplicado { get => _Duplicado; set => _Duplicado = value; }
    }

    /// <summary>Abrir caja.</summary>
    public class AbrirCajaRequestDTO
    {
        int _SucursalId;
        int _UsuarioId;
        decimal _FondoInicial;
        string _Observaciones;
        /// <summary>
        /// The register is optional here, while SucursalId and UsuarioId are non-nullable and so
        /// always carry a value, 0 if unset.
        /// </summary>
        int? _CajaId;
        string _Ficha;
        bool _Automatica;
        public int SucursalId { get => _SucursalId; set => _SucursalId = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public decimal FondoInicial { get => _FondoInicial; set => _FondoInicial = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public int? CajaId { get => _CajaId; set => _CajaId = value; }
        public string Ficha { get => _Ficha; set => _Ficha = value; }
        public bool Automatica { get => _Automatica; set => _Automatica = value; }
    }

    public class AuditarCorteRequestDTO
    {
        /// <summary>
        /// Carries only the counted cash and a note. The audited cut itself is not identified in
        /// this type.
        /// </summary>
        decimal _EfectivoContado;
        string _Observaciones;
        public decimal EfectivoContado { get => _EfectivoContado; set => _EfectivoContado = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
    }

    public class AuditarCorteResultadoDTO
    {
        /// <summary>
        /// The only output of an audit. This type does not show how it is computed or which sign
        /// means a shortage.
        /// </summary>
        decimal _Diferencia;
        public decimal Diferencia { get => _Diferencia; set => _Diferencia = value; }
    }

    /// <summary>Resultado del cierre automático de sesiones de caja.</summary>
    public class AutoCierreResultadoDTO
    {
        /// <summary>
        /// Cerradas is set on its own and is not derived from Sesiones.Count, so the two can
        /// disagree if a caller updates only one.
        /// </summary>
        int _Cerradas;
        List<long> _Sesiones;
        List<string> _Errores;
        /// <summary>
        /// Starts both lists empty, not null, so a fresh result can be filled with Add calls and
        /// serialized without null checks. The setters can still replace either list with null.
        /// </summary>
        public AutoCierreResultadoDTO()
        {
            Sesiones = new List<long>();
            Errores = new List<string>();
        }
        public int Cerradas { get => _Cerradas; set => _Cerradas = value; }
        public List<long> Sesiones { get => _Sesiones; set => _Sesiones = value; }
        public List<string> Errores { get => _Errores; set => _Errores = value; }
    }

    /// <summary>Cerrar sesión de caja.</summary>
    public class CerrarCajaRequestDTO
    {
        /// <summary>
        /// Sessions are identified by a long, unlike the int ids used for registers, branches and
        /// users. This matches the List&lt;long&gt; in AutoCierreResultadoDTO.
        /// </summary>
        long _CajaSesionId;
        int _UsuarioId;
        decimal _EfectivoContado;
        string _Observaciones;
        /// <summary>
        /// Never initialized, so it stays null unless the caller sets it, and consumers must handle
        /// a missing breakdown.
        /// </summary>
        List<DenominacionConteoDTO> _Denominaciones;
        string _FichaCajaAjena;
        string _FichaDiferencia;
        public long CajaSesionId { get => _CajaSesionId; set => _CajaSesionId = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public decimal EfectivoContado { get => _EfectivoContado; set => _EfectivoContado = value; }
        public string Observaciones { get => _Observaciones; set => _Observaciones = value; }
        public List<DenominacionConteoDTO> Denominaciones { get => _Denominaciones; set => _Denominaciones = value; }
        public string FichaCajaAjena { get => _FichaCajaAjena; set => _FichaCajaAjena = value; }
        public string FichaDiferencia { get => _FichaDiferencia; set => _FichaDiferencia = value; }
    }

    /// <summary>Movimiento manual de caja.</summary>
    public class RegistrarMovimientoManualRequestDTO
    {
        long _CajaSesionId;
        /// <summary>
        /// TipoMovimiento and Naturaleza are free-form strings, and nothing here limits them to a
        /// fixed set of values.
        /// </summary>
        string _TipoMovimiento;
        string _Naturaleza;
        /// <summary>
        /// A decimal with no sign check, so whether a negative amount is allowed depends on the
        /// consumer.
        /// </summary>
        decimal _Importe;
        string _Concepto;
        int _UsuarioId;
        /// <summary>
        /// Nullable, so a movement can be recorded without a linked expense concept.
        /// </summary>
        int? _ConceptoGastoId;
        string _Ficha;
        public long CajaSesionId { get => _CajaSesionId; set => _CajaSesionId = value; }
        public string TipoMovimiento { get => _TipoMovimiento; set => _TipoMovimiento = value; }
        public string Naturaleza { get => _Naturaleza; set => _Naturaleza = value; }
        public decimal Importe { get => _Importe; set => _Importe = value; }
        public string Concepto { get => _Concepto; set => _Concepto = value; }
        public int UsuarioId { get => _UsuarioId; set => _UsuarioId = value; }
        public int? ConceptoGastoId { get => _ConceptoGastoId; set => _ConceptoGastoId = value; }
        public string Ficha { get => _Ficha; set => _Ficha = value; }
    }
}
