using System;
using System.Collections.Generic;
using System.ComponentModel.Design.Serialization;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.RateLimiting;
using System.Drawing.Imaging;
using Microsoft.AspNetCore;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.AspNetCore.Builder;
using Microsoft.Extensions.Hosting.WindowsServices;
using Serilog;
using Serilog.AspNetCore;
using Serilog.Formatting.Json;
using Serilog.Formatting;
using Npgsql;
using System.Data.Common;
using Microsoft.AspNetCore.RateLimiting;

namespace TELTAREL
{
        public class FotoRequestDTO
        {
            /// <summary>
            /// The string fields in these types have no default. A property left out of the JSON
            /// stays null, not empty, so readers must handle null.
            /// </summary>
            private string _ContenidoBase64;

            public FotoRequestDTO()
            {
            }

            /// <summary>
            /// ContenidoBase64 is stored as received. Nothing in this type checks that it is valid
            /// Base64 or limits its length.
            /// </summary>
            public string ContenidoBase64
            {
                get
                {
                    return this._ContenidoBase64;
                }
                set
                {
                    this._ContenidoBase64 = value;
                }
            }
        }

        public class TextoResponseDTO
        {
            private string _Valor;

            public TextoResponseDTO()
            {
            }

            public string Valor
            {
                get
                {
                    return this._Valor;
                }
                set
                {
                    this._Valor = value;
                }
            }
        }

        public class RangoPeriodoDTO
        {
            private string _TipoPeriodo;

            /// <summary>
            /// DiaInicioSemana is a plain int with no range check in this type. An omitted field
            /// arrives as 0, so 0 cannot tell "not sent" apart from a real value.
            /// </summary>
            private int _DiaInicioSemana;

            /// <summary>
            /// FechaInicio and FechaFin are non-nullable. An omitted date becomes DateTime.MinValue
            /// rather than null, and nothing here checks that FechaInicio is not after FechaFin.
            /// </summary>
            private DateTime _FechaInicio;

            private DateTime _FechaFin;

            public RangoPeriodoDTO()
            {
            }

            public string TipoPeriodo
            {
                get
                {
                    return this._TipoPeriodo;
                }
                set
                {
                    this._TipoPeriodo = value;
                }
            }

            public int DiaInicioSemana
            {
                get
                {
                    return this._DiaInicioSemana;
                }
                set
                {
                    this._DiaInicioSemana = value;
                }
            }

            public DateTime FechaInicio
            {
                get
                {
                    return this._FechaInicio;
                }
                set
                {
                    this._FechaInicio = value;
                }
            }

            public DateTime FechaFin
            {
                get
                {
                    return this._FechaFin;
                }
                set
                {
                    this._FechaFin = value;
                }
            }
            public bool Ajusta { get; set; } = true;
            public int PeriodoDefaultId { get; set; }
        }

        public class RelojLecturaRequestDTO
        {
            private List<LecturaRelojDTO> _Lecturas;

            public RelojLecturaRequestDTO()
            {
                // Lecturas starts as an empty list, so a new request never has a null list; a list
                // of zero readings is still a valid body. A JSON body that sets "Lecturas" to null
                // explicitly replaces it with null, because the setter stores whatever it is
                // given.
                this.Lecturas = new List<LecturaRelojDTO>();
            }

            public List<LecturaRelojDTO> Lecturas
            {
                get
                {
                    return this._Lecturas;
                }
                set
                {
                    this._Lecturas = value;
                }
            }
        }

        public class PadronRelojRequestDTO
        {
            private int _RelojId;

            private List<EmpleadoRelojDTO> _Empleados;

            public PadronRelojRequestDTO()
            {
                // Empleados starts as an empty list so a roster with no employees serializes as []
                // rather than null. An explicit null in the incoming JSON still overwrites it
                // through the setter.
                this.Empleados = new List<EmpleadoRelojDTO>();
            }

            public int RelojId
            {
                get
                {
                    return this._RelojId;
                }
                set
                {
                    this._RelojId = value;
                }
            }

            public List<EmpleadoRelojDTO> Empleados
            {
                get
                {
                    return this._Empleados;
                }
                set
                {
                    this._Empleados = value;
                }
            }
        }

        public class HomologarRequestDTO
        {
            /// <summary>
            /// Both ids are plain ints. Omitting either one yields 0, which this type does not
            /// reject.
            /// </summary>
            private int _EmpleadoRelojId;

            private int _EmpleadoId;

            public HomologarRequestDTO()
            {
            }

            public int EmpleadoRelojId
            {
                get
                {
                    return this._EmpleadoRelojId;
                }
                set
                {
                    this._EmpleadoRelojId = value;
                }
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }
        }

        public class HomologacionAutomaticaResponseDTO
        {
            private int _Analizados;

            private int _Vinculados;

            private int _Creados;

            /// <summary>
            /// These counters are plain ints that default to 0, so a response that never set them
            /// reports zero rather than leaving them missing.
            /// </summary>
            private int _ChecadasDevueltas;

            private List<EnrolamientoSinResolverDTO> _SinResolver;

            public HomologacionAutomaticaResponseDTO()
            {
                // SinResolver starts empty, so a run that leaves nothing unresolved still returns
                // a list, and callers can read its count without a null check.
                this.SinResolver = new List<EnrolamientoSinResolverDTO>();
            }

            public int Analizados
            {
                get
                {
                    return this._Analizados;
                }
                set
                {
                    this._Analizados = value;
                }
            }

            public int Vinculados
            {
                get
                {
                    return this._Vinculados;
                }
                set
                {
                    this._Vinculados = value;
                }
            }

            public int Creados
            {
                get
                {
                    return this._Creados;
                }
                set
                {
                    this._Creados = value;
                }
            }

            public int ChecadasDevueltas
            {
                get
                {
                    return this._ChecadasDevueltas;
                }
                set
                {
                    this._ChecadasDevueltas = value;
                }
            }

            public List<EnrolamientoSinResolverDTO> SinResolver
            {
                get
                {
                    return this._SinResolver;
                }
                set
                {
                    this._SinResolver = value;
                }
            }
        }

        public class EnrolamientoSinResolverDTO
        {
            private int _Numero;

            private string _Nombre;

            private string _Motivo;

            public EnrolamientoSinResolverDTO()
            {
            }

            public int Numero
            {
                get
                {
                    return this._Numero;
                }
                set
                {
                    this._Numero = value;
                }
            }

            public string Nombre
            {
                get
                {
                    return this._Nombre;
                }
                set
                {
                    this._Nombre = value;
                }
            }

            public string Motivo
            {
                get
                {
                    return this._Motivo;
                }
                set
                {
                    this._Motivo = value;
                }
            }
        }

        public class ChecadaManualRequestDTO
        {
            private int _EmpleadoId;

            /// <summary>
            /// FechaHora is a DateTime whose Kind follows the incoming JSON text. A value with no
            /// offset deserializes as Unspecified, so no time zone is implied.
            /// </summary>
            private DateTime _FechaHora;

            /// <summary>
            /// TipoMarca is a raw int with no range check. An omitted value arrives as 0.
            /// </summary>
            private int _TipoMarca;

            private string _Motivo;

            public ChecadaManualRequestDTO()
            {
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public DateTime FechaHora
            {
                get
                {
                    return this._FechaHora;
                }
                set
                {
                    this._FechaHora = value;
                }
            }

            public int TipoMarca
            {
                get
                {
                    return this._TipoMarca;
                }
                set
                {
                    this._TipoMarca = value;
                }
            }

            public string Motivo
            {
                get
                {
                    return this._Motivo;
                }
                set
                {
                    this._Motivo = value;
                }
            }
        }

        public class EncargadoAperturaRequestDTO
        {
            private int _SucursalId;

            private int _EmpleadoId;

            private bool _Activo;

            public EncargadoAperturaRequestDTO()
            {
                // Activo defaults to true, so a request that leaves the field out counts as
                // active. To deactivate, the caller must send false explicitly, because an omitted
                // bool is never read as false here.
                this.Activo = true;
            }

            public int SucursalId
            {
                get
                {
                    return this._SucursalId;
                }
                set
                {
                    this._SucursalId = value;
                }
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public bool Activo
            {
                get
                {
                    return this._Activo;
                }
                set
                {
                    this._Activo = value;
                }
            }
        }

        public class VincularAdmsRequestDTO
        {
            private int _DispositivoId;

            /// <summary>
            /// RelojId is nullable, so a request can leave the clock unset, which a plain int
            /// cannot do, since an int would read as 0. Whether null means unlinking is not settled
            /// by this type.
            /// </summary>
            private int? _RelojId;

            public VincularAdmsRequestDTO()
            {
            }

            public int DispositivoId
            {
                get
                {
                    return this._DispositivoId;
                }
                set
                {
                    this._DispositivoId = value;
                }
            }

            public int? RelojId
            {
                get
                {
                    return this._RelojId;
                }
                set
                {
                    this._RelojId = value;
                }
            }
        }

#if !SERVIDOR_VB // ConteoResponseDTO stands in the VB server
        public class ConteoResponseDTO
        {
            private int _Total;

            public ConteoResponseDTO()
            {
            }

            public int Total
            {
                get
                {
                    return this._Total;
                }
                set
                {
                    this._Total = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // MotivoRequestDTO stands in the VB server
        public class MotivoRequestDTO
        {
            private string _Motivo;

            public MotivoRequestDTO()
            {
            }

            public string Motivo
            {
                get
                {
                    return this._Motivo;
                }
                set
                {
                    this._Motivo = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // PrenominaRequestDTO stands in the VB server
        public class PrenominaRequestDTO
        {
            private int _PeriodoId;

            private int _SucursalId;

            /// <summary>
            /// These dates are non-nullable. If one is left out of the JSON it becomes
            /// DateTime.MinValue, so any check for a missing date has to test that value, not null.
            /// </summary>
            private DateTime _FechaInicio;

            private DateTime _FechaFin;

            /// <summary>
            /// Cerrar defaults to false when omitted, so the caller must send true explicitly
            /// before this request asks for the period to be closed.
            /// </summary>
            private bool _Cerrar;

            public PrenominaRequestDTO()
            {
            }

            public int PeriodoId
            {
                get
                {
                    return this._PeriodoId;
                }
                set
                {
                    this._PeriodoId = value;
                }
            }

            public int SucursalId
            {
                get
                {
                    return this._SucursalId;
                }
                set
                {
                    this._SucursalId = value;
                }
            }

            public DateTime FechaInicio
            {
                get
                {
                    return this._FechaInicio;
                }
                set
                {
                    this._FechaInicio = value;
                }
            }

            public DateTime FechaFin
            {
                get
                {
                    return this._FechaFin;
                }
                set
                {
                    this._FechaFin = value;
                }
            }

            public bool Cerrar
            {
                get
                {
                    return this._Cerrar;
                }
                set
                {
                    this._Cerrar = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // AutorizarConceptoRequestDTO stands in the VB server
        public class AutorizarConceptoRequestDTO
        {
            private int _EmpleadoId;

            private int _ConceptoId;

            /// <summary>
            /// Both dates are required value types. A missing one deserializes as
            /// DateTime.MinValue, and this type does not enforce their order.
            /// </summary>
            private DateTime _FechaInicio;

            private DateTime _FechaFin;

            private string _Nota;

            public AutorizarConceptoRequestDTO()
            {
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public int ConceptoId
            {
                get
                {
                    return this._ConceptoId;
                }
                set
                {
                    this._ConceptoId = value;
                }
            }

            public DateTime FechaInicio
            {
                get
                {
                    return this._FechaInicio;
                }
                set
                {
                    this._FechaInicio = value;
                }
            }

            public DateTime FechaFin
            {
                get
                {
                    return this._FechaFin;
                }
                set
                {
                    this._FechaFin = value;
                }
            }

            public string Nota
            {
                get
                {
                    return this._Nota;
                }
                set
                {
                    this._Nota = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // JustificacionRequestDTO stands in the VB server
        public class JustificacionRequestDTO
        {
            private int _EmpleadoId;

            private DateTime _Fecha;

            private string _Tipo;

            private string _Observaciones;

            public JustificacionRequestDTO()
            {
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public DateTime Fecha
            {
                get
                {
                    return this._Fecha;
                }
                set
                {
                    this._Fecha = value;
                }
            }

            public string Tipo
            {
                get
                {
                    return this._Tipo;
                }
                set
                {
                    this._Tipo = value;
                }
            }

            public string Observaciones
            {
                get
                {
                    return this._Observaciones;
                }
                set
                {
                    this._Observaciones = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // DiferirRequestDTO stands in the VB server
        public class DiferirRequestDTO
        {
            private int _EmpleadoId;

            private int _PeriodoId;

            private int _SucursalId;

            /// <summary>
            /// The range fields are non-nullable like the other requests. Missing dates become
            /// DateTime.MinValue, and a missing id becomes 0.
            /// </summary>
            private DateTime _FechaInicio;

            private DateTime _FechaFin;

            private string _Motivo;

            public DiferirRequestDTO()
            {
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public int PeriodoId
            {
                get
                {
                    return this._PeriodoId;
                }
                set
                {
                    this._PeriodoId = value;
                }
            }

            public int SucursalId
            {
                get
                {
                    return this._SucursalId;
                }
                set
                {
                    this._SucursalId = value;
                }
            }

            public DateTime FechaInicio
            {
                get
                {
                    return this._FechaInicio;
                }
                set
                {
                    this._FechaInicio = value;
                }
            }

            public DateTime FechaFin
            {
                get
                {
                    return this._FechaFin;
                }
                set
                {
                    this._FechaFin = value;
                }
            }

            public string Motivo
            {
                get
                {
                    return this._Motivo;
                }
                set
                {
                    this._Motivo = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // AbonoPrestamoRequestDTO stands in the VB server
        public class AbonoPrestamoRequestDTO
        {
            private DateTime _Fecha;

            /// <summary>
            /// Importe is decimal so a money amount keeps exact base-10 cents, where a double would
            /// round. This type accepts zero and negative values.
            /// </summary>
            private decimal _Importe;

            private string _Referencia;

            private string _Observaciones;

            public AbonoPrestamoRequestDTO()
            {
            }

            public DateTime Fecha
            {
                get
                {
                    return this._Fecha;
                }
                set
                {
                    this._Fecha = value;
                }
            }

            public decimal Importe
            {
                get
                {
                    return this._Importe;
                }
                set
                {
                    this._Importe = value;
                }
            }

            public string Referencia
            {
                get
                {
                    return this._Referencia;
                }
                set
                {
                    this._Referencia = value;
                }
            }

            public string Observaciones
            {
                get
                {
                    return this._Observaciones;
                }
                set
                {
                    this._Observaciones = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // AsignarConceptoRequestDTO stands in the VB server
        public class AsignarConceptoRequestDTO
        {
            private int _EmpleadoId;

            private int _ConceptoId;

            /// <summary>
            /// ValorOverride is nullable, so leaving it out is distinct from an explicit 0. A 0 is
            /// a real value, while null means no override was given.
            /// </summary>
            private decimal? _ValorOverride;

            /// <summary>
            /// FechaInicio and FechaFin are nullable here, unlike the dates in the other requests,
            /// so either end of the range may be left open. The type itself does not check that the
            /// start comes before the end.
            /// </summary>
            private DateTime? _FechaInicio;

            private DateTime? _FechaFin;

            private bool _Activo;

            public AsignarConceptoRequestDTO()
            {
                // Activo defaults to true, so an assignment posted without the field is active.
                // Only an explicit false turns it off.
                this.Activo = true;
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public int ConceptoId
            {
                get
                {
                    return this._ConceptoId;
                }
                set
                {
                    this._ConceptoId = value;
                }
            }

            public decimal? ValorOverride
            {
                get
                {
                    return this._ValorOverride;
                }
                set
                {
                    this._ValorOverride = value;
                }
            }

            public DateTime? FechaInicio
            {
                get
                {
                    return this._FechaInicio;
                }
                set
                {
                    this._FechaInicio = value;
                }
            }

            public DateTime? FechaFin
            {
                get
                {
                    return this._FechaFin;
                }
                set
                {
                    this._FechaFin = value;
                }
            }

            public bool Activo
            {
                get
                {
                    return this._Activo;
                }
                set
                {
                    this._Activo = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // SbcRequestDTO stands in the VB server
        public class SbcRequestDTO
        {
            private int _EmpleadoId;

            /// <summary>
            /// Sbc is decimal so the salary amount stays exact. This type places no lower bound on
            /// it, so 0 and negatives pass through.
            /// </summary>
            private decimal _Sbc;

            /// <summary>
            /// VigenteDesde is a non-nullable DateTime. An omitted value arrives as
            /// DateTime.MinValue, not as today.
            /// </summary>
            private DateTime _VigenteDesde;

            public SbcRequestDTO()
            {
            }

            public int EmpleadoId
            {
                get
                {
                    return this._EmpleadoId;
                }
                set
                {
                    this._EmpleadoId = value;
                }
            }

            public decimal Sbc
            {
                get
                {
                    return this._Sbc;
                }
                set
                {
                    this._Sbc = value;
                }
            }

            public DateTime VigenteDesde
            {
                get
                {
                    return this._VigenteDesde;
                }
                set
                {
                    this._VigenteDesde = value;
                }
            }
        }
#endif

#if !SERVIDOR_VB // EmisorSucursalRequestDTO stands in the VB server
        public class EmisorSucursalRequestDTO
        {
            private int _SucursalId;

            /// <summary>
            /// ConfigId is nullable, so "no configuration" stays distinct from an id of 0. An
            /// omitted field deserializes to null, not 0.
            /// </summary>
            private int? _ConfigId;

            public EmisorSucursalRequestDTO()
            {
            }

            public int SucursalId
            {
                get
                {
                    return this._SucursalId;
                }
                set
                {
                    this._SucursalId = value;
                }
            }

            public int? ConfigId
            {
                get
                {
                    return this._ConfigId;
                }
                set
                {
                    this._ConfigId = value;
                }
            }
        }
#endif
    }
