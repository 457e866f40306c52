/*
 * Request bodies for the stages of a stock transfer between warehouses: creating a request,
 * fulfilling it, receiving it, recording a return with an incident, returning after receipt, and
 * closing a request. Each later stage points back to an earlier one through a long id: fulfilment
 * to request, receipt and incident return to fulfilment, and return to receipt.
 */
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http.Features;
using TELTAREL;

namespace TELTAREL;

public class CrearSolicitudTraspasoRequestDTO
{
    public int AlmacenSolicitanteId { get; set; }
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    /// <summary>
    /// Lineas is nullable, so a body without the list arrives as null rather than empty; the string
    /// properties have no initializer and stay null when the JSON omits them.
    /// </summary>
    public List<LineaSolicitudTraspasoDTO>? Lineas { get; set; }
    public string Observaciones { get; set; }
    public string Rama { get; set; }
}

public class RegistrarSurtidoRequestDTO
{
    public int AlmacenSurtidorId { get; set; }
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    /// <summary>
    /// SolicitudId ties this fulfilment to the request created through
    /// CrearSolicitudTraspasoRequestDTO.
    /// </summary>
    public long SolicitudId { get; set; }
    public List<LineaSurtidoTraspasoDTO>? Lineas { get; set; }
    public string Observaciones { get; set; }
    public string Rama { get; set; }
}

public class RegistrarRecepcionRequestDTO
{
    public int AlmacenReceptorId { get; set; }
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    public long SurtidoId { get; set; }
    public List<LineaRecepcionTraspasoDTO>? Lineas { get; set; }
    public string Observaciones { get; set; }
    public string Rama { get; set; }
}

public class RegistrarRegresoRequestDTO
{
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    /// <summary>
    /// Like the receipt, this points at a fulfilment rather than a receipt, and MotivoIncidencia is
    /// its only field beyond the set shared with the other stages.
    /// </summary>
    public long SurtidoId { get; set; }
    public List<LineaRegresoTraspasoDTO>? Lineas { get; set; }
    public string MotivoIncidencia { get; set; }
    public string Observaciones { get; set; }
    public string Rama { get; set; }
}

public class RegistrarDevolucionTraspasoRequestDTO
{
    public int AlmacenDevuelveId { get; set; }
    public int SucursalId { get; set; }
    public int UsuarioId { get; set; }
    /// <summary>
    /// A return here points at a receipt id, so it follows a recorded receipt rather than a
    /// fulfilment.
    /// </summary>
    public long RecepcionId { get; set; }
    public List<LineaDevolucionTraspasoDTO>? Lineas { get; set; }
    public string Observaciones { get; set; }
    public string Rama { get; set; }
}

/// <summary>
/// Carries no warehouse, branch, branch name or lines: only the request id, the user and a reason.
/// </summary>
public class CerrarSolicitudRequestDTO
{
    public long SolicitudId { get; set; }
    public int UsuarioId { get; set; }
    public string Motivo { get; set; }
}
