namespace TELTAREL;

#if !SERVIDOR_VB // GuardarRepositorioRequestDTO stands in the VB server
/// <summary>
/// Solicitud para crear o editar un repositorio de efectivo/bancos.
/// </summary>
public class GuardarRepositorioRequestDTO
{
    public int Id { get; set; }
    public int EmpresaId { get; set; }
    public int? SucursalId { get; set; }
    public string Tipo { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public int? CuentaContableId { get; set; }
    public int MonedaId { get; set; }
    public int? ResponsableUsuarioId { get; set; }
    public bool Activo { get; set; }
}
#endif

/// <summary>
/// Solicitud para registrar un traspaso interno entre repositorios (ej. corte de caja).
/// </summary>
public class RegistrarTraspasoRequestDTO
{
    public int OrigenId { get; set; }
    public int DestinoId { get; set; }
    public decimal Importe { get; set; }
    public string Concepto { get; set; }
    public int UsuarioId { get; set; }
    public long? DocumentoReferenciaId { get; set; }
    public string Ficha { get; set; }
}

/// <summary>
/// Solicitud para registrar un depósito o retiro de banco.
/// </summary>
public class RegistrarDepositoRetiroRequestDTO
{
    public int RepositorioId { get; set; }
    public string TipoMovimiento { get; set; }
    public decimal Importe { get; set; }
    public int? CuentaContableContraparteId { get; set; }
    public string Concepto { get; set; }
    public int UsuarioId { get; set; }
    public string Ficha { get; set; }
}

/// <summary>
/// Solicitud para registrar un gasto operativo desde el catalogo de conceptos.
/// </summary>
public class RegistrarGastoRequestDTO
{
    public int ConceptoGastoId { get; set; }
    public int RepositorioFinancieroId { get; set; }
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    public decimal Importe { get; set; }
    public string Beneficiario { get; set; }
    public string Concepto { get; set; }
    public int? ProyectoId { get; set; }
    public string FichaProyecto { get; set; }
    public bool Ampliacion { get; set; }
}

/// <summary>
/// Reglas de autorización configurables por concepto de gasto.
/// </summary>
public class ReglasAutorizacionConceptoDTO
{
    public bool RequiereSiempre { get; set; }
    public decimal? MontoMaximo { get; set; }
}

/// <summary>
/// Solicitud para cancelar un gasto ya registrado.
/// </summary>
public class CancelarGastoRequestDTO
{
    public long DocumentoId { get; set; }
    public int UsuarioId { get; set; }
    public string? Motivo { get; set; }
}

/// <summary>
/// Solicitud para crear o editar un concepto del catálogo de gastos.
/// </summary>
public class GuardarConceptoGastoRequestDTO
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public int? CuentaContableId { get; set; }
    public bool Activo { get; set; }
    public bool RequiereAutorizacion { get; set; }
    public decimal? MontoMaximoSinAutorizacion { get; set; }
    public long? CajaSesionId { get; set; }
    public int? NomConceptoId { get; set; }
    public int? FamiliaId { get; set; }
    public string NomModalidad { get; set; }
    public bool? SinEmpleado { get; set; }
}

/// <summary>
/// Solicitud para crear o editar una cuenta contable del catálogo.
/// </summary>
public class GuardarCuentaContableRequestDTO
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public string Naturaleza { get; set; }
    public string TipoCuenta { get; set; }
    public bool AceptaMovimientos { get; set; }
    public string? CodigoAgrupadorSat { get; set; }
    public int? ParentId { get; set; }
    public bool Activo { get; set; }
}

/// <summary>
/// Solicitud para eliminar una cuenta contable del catálogo.
/// </summary>
public class EliminarCuentaContableRequestDTO
{
    public int Id { get; set; }
}
