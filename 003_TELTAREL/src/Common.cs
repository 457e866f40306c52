using Microsoft.AspNetCore.Http;

namespace TELTAREL;

// DTO para login
public class LoginRequestDTO
{
    /// <summary>
    /// Both credentials default to null when absent from the request body; nothing here rejects
    /// empty or missing values.
    /// </summary>
    private string _Usuario;
    private string _Password;
    public string Usuario
    {
        get
        {
            return this._Usuario;
        }

        set
        {
            this._Usuario = value;
        }
    }

    public string Password
    {
        get
        {
            return this._Password;
        }

        set
        {
            this._Password = value;
        }
    }
    public string Empresa { get; set; }
}

public class LoginResponseDTO
{
    /// <summary>
    /// Token and Contexto are null until the server fills them, so a client must not assume either
    /// is present.
    /// </summary>
    private string _Token;
    private ContextoSesion _Contexto;
    public string Token
    {
        get
        {
            return this._Token;
        }

        set
        {
            this._Token = value;
        }
    }

    public ContextoSesion Contexto
    {
        get
        {
            return this._Contexto;
        }

        set
        {
            this._Contexto = value;
        }
    }
}

// DTO de la revisión "sin instalar" (NO se instala solo: el admin decide)
public class ActualizacionServidorDTO
{
    private string _Producto;
    private string _VersionInstalada;
    private string _VersionPublicada;
    private string _Titulo;
    private string _Notas;
    private string _Tamano;
    private string _PublicadaEn;
    /// <summary>
    /// Hay is the only flag telling whether a newer revision exists; the version strings are plain
    /// text and are not compared here.
    /// </summary>
    private bool _Hay;
    private string _Mensaje;
    /// <summary>
    /// Every string property starts as empty rather than null, so a serialized "no update" response
    /// carries empty strings; Hay stays false until set.
    /// </summary>
    public ActualizacionServidorDTO()
    {
        this.Producto = "";
        this.VersionInstalada = "";
        this.VersionPublicada = "";
        this.Titulo = "";
        this.Notas = "";
        this.Tamano = "";
        this.PublicadaEn = "";
        this.Mensaje = "";
    }

    public string Producto
    {
        get
        {
            return this._Producto;
        }

        set
        {
            this._Producto = value;
        }
    }

    public string VersionInstalada
    {
        get
        {
            return this._VersionInstalada;
        }

        set
        {
            this._VersionInstalada = value;
        }
    }

    public string VersionPublicada
    {
        get
        {
            return this._VersionPublicada;
        }

        set
        {
            this._VersionPublicada = value;
        }
    }

    public string Titulo
    {
        get
        {
            return this._Titulo;
        }

        set
        {
            this._Titulo = value;
        }
    }

    public string Notas
    {
        get
        {
            return this._Notas;
        }

        set
        {
            this._Notas = value;
        }
    }

    public string Tamano
    {
        get
        {
            return this._Tamano;
        }

        set
        {
            this._Tamano = value;
        }
    }

    public string PublicadaEn
    {
        get
        {
            return this._PublicadaEn;
        }

        set
        {
            this._PublicadaEn = value;
        }
    }

    public bool Hay
    {
        get
        {
            return this._Hay;
        }

        set
        {
            this._Hay = value;
        }
    }

    public string Mensaje
    {
        get
        {
            return this._Mensaje;
        }

        set
        {
            this._Mensaje = value;
        }
    }
}

// DTO de empresa activa
public class EmpresaActivaDTO
{
    /// <summary>
    /// Defaults to 0 when the field is missing, which is indistinguishable from an explicit 0.
    /// </summary>
    private int _EmpresaId;
    public int EmpresaId
    {
        get
        {
            return this._EmpresaId;
        }

        set
        {
            this._EmpresaId = value;
        }
    }
}

// Configuración de decimales: GENERAL aplica a todo el ERP; FISCAL sólo a las
// 8 campos de notas de crédito/débito y devoluciones (lo que entra al SAT en
// DECLARACIÓN, XML y e-cinco). Leídos desde wpConfig por el ERP Windows.
public class DecimalesConfigDTO
{
    /// <summary>
    /// No range is enforced on either count; zero or negative values are stored as received.
    /// </summary>
    private int _DecimalesGeneral;
    private int _DecimalesFiscal;
    public int DecimalesGeneral
    {
        get
        {
            return this._DecimalesGeneral;
        }

        set
        {
            this._DecimalesGeneral = value;
        }
    }

    public int DecimalesFiscal
    {
        get
        {
            return this._DecimalesFiscal;
        }

        set
        {
            this._DecimalesFiscal = value;
        }
    }
    public string FormatoFecha { get; set; }
}

// Preferencias de búsqueda por máscara (por usuario, van en el token del JWT).
// SoloConSaldoPorDefecto se lee en el módulo fiscal.
public class PreferenciasBusquedaDTO
{
    /// <summary>
    /// Defaults to false when the preference was never set.
    /// </summary>
    private bool _SoloConSaldoPorDefecto;
    public bool SoloConSaldoPorDefecto
    {
        get
        {
            return this._SoloConSaldoPorDefecto;
        }

        set
        {
            this._SoloConSaldoPorDefecto = value;
        }
    }
}

// Modo de cálculo del margen en la lista y la tarjeta de artículos. Viene de
// config/margen.json (seleccionable por administradoras); cada estación puede
// alinearse a él con "F9=Sincronizar". Valores: "VENTA_MENOS_COSTO" y
// "COSTO_AUT" (este se hace visible en versiones futuras); se reconoce además
// el legado "UTILIDAD_BRUTA" (tratado como VENTA_MENOS_COSTO).
public class MargenModoDTO
{
    /// <summary>
    /// Plain string with no validation: any value, including unknown modes or null, passes through
    /// unchanged, so readers must handle the legacy alias and unrecognised text themselves.
    /// </summary>
    private string _Modo;
    public string Modo
    {
        get
        {
            return this._Modo;
        }

        set
        {
            this._Modo = value;
        }
    }
}

// Información para la ventana Acerca De: nombre de la empresa, versión de
// licencia y estado (vigente / vence en X días / vencida).
public class AboutInfoDTO
{
    private string _Nombre;
    private string _VersionLicencia;
    /// <summary>
    /// Free text; the vigente / vence / vencida states are not enforced by this type.
    /// </summary>
    private string _EstadoLicencia;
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

    public string VersionLicencia
    {
        get
        {
            return this._VersionLicencia;
        }

        set
        {
            this._VersionLicencia = value;
        }
    }

    public string EstadoLicencia
    {
        get
        {
            return this._EstadoLicencia;
        }

        set
        {
            this._EstadoLicencia = value;
        }
    }
}

// Salud ligera: confirma que el servidor responde.
public class SaludDTO
{
    private string _Estado;
    private string _Version;
    /// <summary>
    /// False is also the default, so an unset value reads as an unreachable database.
    /// </summary>
    private bool _BdAlcanzable;
    private string _BaseDatos;
    private string _HostBd;
    public string Estado
    {
        get
        {
            return this._Estado;
        }

        set
        {
            this._Estado = value;
        }
    }

    public string Version
    {
        get
        {
            return this._Version;
        }

        set
        {
            this._Version = value;
        }
    }

    public bool BdAlcanzable
    {
        get
        {
            return this._BdAlcanzable;
        }

        set
        {
            this._BdAlcanzable = value;
        }
    }

    public string BaseDatos
    {
        get
        {
            return this._BaseDatos;
        }

        set
        {
            this._BaseDatos = value;
        }
    }

    public string HostBd
    {
        get
        {
            return this._HostBd;
        }

        set
        {
            this._HostBd = value;
        }
    }
    public string Licencia { get; set; }
    public string LicenciaMotivo { get; set; }
    public int LicenciaDias { get; set; }
    public string LicenciaCandado { get; set; }
    public string ObligatoriaDesde { get; set; }
    public string VersionBd { get; set; }
    public string Empresa { get; set; }
    public string Sucursal { get; set; }
    public bool IdentidadDeclarada { get; set; }
    public bool IdentidadAmbigua { get; set; }
    public List<string> Avisos { get; set; }
}

// Equivalente del "ClaveMaestraSup": un usuario con rol de supervisor
// (administradora o administrador) puede autorizar una operación escribiendo
// sus propias credenciales. Se valida contra rpwebusuarios sin emitir token.
public class AutorizarSupervisorRequestDTO
{
    /// <summary>
    /// Carries the supervisor's own credentials, separate from the caller's session; no token is
    /// issued from this request.
    /// </summary>
    private string _Usuario;
    private string _Password;
    private string _Operacion;
    private string _Entidad;
    /// <summary>
    /// Typed as object so the id can hold any shape the entity uses; nothing here restricts its
    /// type or checks it against Entidad.
    /// </summary>
    private object _EntidadId;
    public string Usuario
    {
        get
        {
            return this._Usuario;
        }

        set
        {
            this._Usuario = value;
        }
    }

    public string Password
    {
        get
        {
            return this._Password;
        }

        set
        {
            this._Password = value;
        }
    }

    public string Operacion
    {
        get
        {
            return this._Operacion;
        }

        set
        {
            this._Operacion = value;
        }
    }

    public string Entidad
    {
        get
        {
            return this._Entidad;
        }

        set
        {
            this._Entidad = value;
        }
    }

    public object EntidadId
    {
        get
        {
            return this._EntidadId;
        }

        set
        {
            // GetObjectValue copies a boxed value type so this field does not alias another
            // holder's box; reference objects and null are stored as given.
            this._EntidadId = System.Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(value);
        }
    }
}
