/*
 * Registers minimal-API HTTP routes under /api/caja that turn route, query-string and JSON-body
 * values into calls on CajaPos, ImpresionTicketServerPos and PuenteOperativoPos, then wrap the
 * results in DTOs or anonymous { Valor } objects. Mapear has to run once on the WebApplication at
 * startup; the lambdas it registers then run on every matching request. The GET routes here do no
 * permission check and pass straight through. Most POST routes first ask PermisosApi.Denegado for
 * a named permission and return its result when it is non-null. Several also compare the body's
 * UsuarioId with the shared static Sesion.UsuarioActualID, and most convert exceptions into a 400
 * carrying the exception message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    /// <summary>
    /// Caja POS como servicio invocable desde el frontend.
    /// Cada endpoint delega en el codigo de negocio existente (clase CajaPos del Core),
    /// sin reescribir nada.
    /// </summary>
    public static class CajaEndpoints
    {
        /// <summary>
        /// Confia pero verifica: OperacionesRequest.usuarioId no puede ser cualquiera del
        /// browser. Se exige que coincida con el usuario de la sesion de navegador.
        /// Si Sesion.UsuarioActualID es 0 (nadie logueado) la operacion se rechaza.
        /// </summary>
        private static IResult ValidarUsuarioDeLaSesion(int usuarioIdDelBody)
        {
            // Both conditions reject. With session user 7, a body UsuarioId of 7 passes and 9 is
            // refused. With session user 0, every body value is refused, including 0, so a body of
            // 0 cannot match an empty session.
            if (Sesion.UsuarioActualID == 0 || usuarioIdDelBody != Sesion.UsuarioActualID)
            {
                return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion." });
            }
            // Null means the caller may continue. Every caller tests the result for null and
            // returns it unchanged as the response when it is not null.
            return null;
        }

        /// <summary>
        /// Only registers routes and runs nothing itself. Parameters named in a route template such
        /// as {cajaId} bind from the path. Other simple parameters bind from the query string, and
        /// DTO parameters on POST routes bind from the JSON body.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // ===================== LECTURAS =====================

            // Sesion abierta para una sucursal/caja (null si no hay).
            app.MapGet("/api/caja/sesion-abierta",
                IResult (int sucursalId, int? cajaId) =>
                {
                    // cajaId is nullable, so the query may omit it. When no session is open the
                    // status is still 200 and the value is whatever CajaPos returns, not a 404.
                    return Results.Ok(CajaPos.ObtenerSesionAbierta(sucursalId, cajaId));
                });

            // Sesion abierta del usuario.
            app.MapGet("/api/caja/sesion-abierta-usuario",
                IResult (int sucursalId, int usuarioId) =>
                {
                    // usuarioId is used as sent in the query string; read routes do not compare it
                    // with Sesion.UsuarioActualID.
                    return Results.Ok(CajaPos.ObtenerSesionAbiertaDelUsuario(sucursalId, usuarioId));
                });

            // Sesion abierta para cobranza.
            app.MapGet("/api/caja/sesion-abierta-cobranza",
                IResult (int sucursalId, int usuarioId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionAbiertaParaCobranza(sucursalId, usuarioId));
                });

            // Sesion abierta para remisiones del usuario.
            app.MapGet("/api/caja/sesion-abierta-remisiones",
                IResult (int sucursalId, int usuarioId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionRemisionesDelUsuario(sucursalId, usuarioId));
                });

            // Numero de cajas de remisiones de la sucursal.
            app.MapGet("/api/caja/cajas-remisiones/{sucursalId}",
                IResult (int sucursalId) =>
                {
                    // The count is not returned bare. It is wrapped in DecimalResponseDTO under
                    // Valor, the same envelope shape the client reads for other numeric answers.
                    return Results.Ok(new DecimalResponseDTO { Valor = CajaPos.ContarCajasRemisiones(sucursalId) });
                });

            // Sesion abierta para pago a proveedores.
            app.MapGet("/api/caja/sesion-abierta-pago-proveedores",
                IResult (int sucursalId, int usuarioId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionAbiertaParaPagoProveedores(sucursalId, usuarioId));
                });

            // Sesion abierta para devoluciones.
            app.MapGet("/api/caja/sesion-abierta-devolucion",
                IResult (int sucursalId, int usuarioId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionAbiertaParaDevolucion(sucursalId, usuarioId));
                });

            // Copias de ticket por caja.
            app.MapGet("/api/caja/{cajaId}/copias-ticket",
                IResult (int cajaId) =>
                {
                    return Results.Ok(CajaPos.ObtenerCopiasTicket(cajaId));
                });
            // The path supplies cajaId and the JSON body supplies the whole list of copies to
            // store for that caja.
            app.MapPost("/api/caja/{cajaId}/copias-ticket/guardar",
                IResult (int cajaId, List<CopiaTicketDTO> req) =>
                {
                    // No try/catch wraps this call, so an exception from GuardarCopiasTicket
                    // leaves the handler instead of becoming an ErrorResponseDTO.
                    CajaPos.GuardarCopiasTicket(cajaId, req);
                    return Results.Ok();
                });

            // Configuracion de la caja POS.
            app.MapGet("/api/caja/{cajaId}/almacen",
                IResult (int cajaId) =>
                {
                    // The GET routes on caja settings that follow all reply with an anonymous
                    // object whose single property is Valor, so the client reads every one the
                    // same way.
                    return Results.Ok(new { Valor = CajaPos.ObtenerAlmacenDeCaja(cajaId) });
                });
            app.MapGet("/api/caja/{cajaId}/usa-bascula",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaUsaBascula(cajaId) });
                });
            // Cajon de dinero disponible.
            app.MapGet("/api/caja/{cajaId}/cajon-disponible",
                IResult (int cajaId) =>
                {
                    // Availability is answered by the ticket-printing class, not by CajaPos, and
                    // is wrapped in BooleanResponseDTO.
                    return Results.Ok(new BooleanResponseDTO { Valor = ImpresionTicketServerPos.CajonDisponible(cajaId) });
                });
            // Abre el cajon de dinero.
            app.MapPost("/api/caja/{cajaId}/abrir-cajon",
                IResult (int cajaId) =>
                {
                    // Permission is checked before anything touches the drawer. If Denegado
                    // returns a result, the handler returns it unchanged and the try block never
                    // runs.
                    var negado = PermisosApi.Denegado("posAbrirCajon");
                    if (negado != null) return negado;
                    try
                    {
                        // Any exception from opening the drawer is caught below and turned into a
                        // 400 with its message. The success reply carries Exito = true.
                        ImpresionTicketServerPos.AbrirCajon(cajaId);
                        return Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Cajon abierto." });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
            // rapido is not in the route template, so it binds from the query string, for example
            // ?rapido=true. This write is gated by the posVenta permission.
            app.MapPost("/api/caja/{cajaId}/modo-rapido",
                IResult (int cajaId, bool rapido) =>
                {
                    var negado = PermisosApi.Denegado("posVenta");
                    if (negado != null) return negado;
                    // No try/catch here: an exception from saving the mode leaves the handler
                    // instead of becoming a 400 ErrorResponseDTO.
                    CajaPos.GuardarCajaModoRapido(cajaId, rapido);
                    return Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Modo de captura guardado." });
                });
            app.MapGet("/api/caja/{cajaId}/modo-rapido",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaModoRapido(cajaId) });
                });
            app.MapGet("/api/caja/{cajaId}/grupo",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaGrupo(cajaId) });
                });
            app.MapGet("/api/caja/{cajaId}/acepta-gastos",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaAceptaGastos(cajaId) });
                });
            app.MapPost("/api/caja/movimiento-manual",
                IResult (RegistrarMovimientoManualRequestDTO req) =>
                {
                    // Two checks run in order before the try. The permission check comes first,
                    // then the body's UsuarioId must equal the session user. A request with the
                    // right permission but UsuarioId 9 while the session user is 7 gets the
                    // "Sesion invalida" 400.
                    var negado = PermisosApi.Denegado("posCajaMovimiento");
                    if (negado != null) return negado;
                    var denegBody = ValidarUsuarioDeLaSesion(req.UsuarioId);
                    if (denegBody != null) return denegBody;
                    try
                    {
                        // The request's fields are passed through in this order, and the new
                        // movement's id comes back as DocumentoId.
                        var id = CajaPos.RegistrarMovimientoManual(req.CajaSesionId, req.TipoMovimiento, req.Naturaleza, req.Importe, req.Concepto, req.UsuarioId, req.ConceptoGastoId, req.Ficha);
                        return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
            app.MapGet("/api/caja/{cajaId}/cobra",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaCobra(cajaId) });
                });
            app.MapGet("/api/caja/{cajaId}/vende-a-credito",
                IResult (int cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerCajaVendeACredito(cajaId) });
                });
            app.MapGet("/api/caja/exige-autorizacion-cambio-precio",
                IResult (int? cajaId) =>
                {
                    // When the query omits cajaId, null is passed on to CajaPos, and CajaPos
                    // decides what a missing caja means.
                    return Results.Ok(new { Valor = CajaPos.ExigeAutorizacionCambioPrecio(cajaId) });
                });

            app.MapGet("/api/caja/validar-sucursal-lista-para-operar",
                IResult (int sucursalId) =>
                {
                    // This reply uses a Mensaje property, not Valor. The client reads the text
                    // that CajaPos returns.
                    return Results.Ok(new { Mensaje = CajaPos.ValidarSucursalListaParaOperar(sucursalId) });
                });

            app.MapGet("/api/caja/sucursal-permite-cobranza-caja",
                IResult (int sucursalId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.SucursalPermiteCobranzaCaja(sucursalId) });
                });
            app.MapGet("/api/caja/sucursal-permite-pago-proveedores-caja",
                IResult (int sucursalId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.SucursalPermitePagoProveedoresCaja(sucursalId) });
                });
            app.MapGet("/api/caja/evaluar-recordatorio-retiro",
                IResult (int? cajaId, long cajaSesionId) =>
                {
                    // Both parameters bind from the query. cajaId may be absent, but cajaSesionId
                    // is a non-nullable long, so a request without it fails binding.
                    var eval = CajaPos.EvaluarRecordatorioRetiro(cajaId, cajaSesionId);
                    // Only the three members Excede, Restrictivo and Mensaje are copied from the
                    // evaluation into the DTO the client receives.
                    return Results.Ok(new RecordatorioRetiroDTO { Excede = eval.Excede, Restrictivo = eval.Restrictivo, Mensaje = eval.Mensaje });
                });

            // ===================== CATALOGOS PARA EL CATALOGO DE CAJAS =====================

            app.MapGet("/api/caja/cajas-sucursal",
                IResult (int sucursalId) =>
                {
                    // Each item's short field names (acepCobCxC, acepDev, acepGas, acepPagProv)
                    // are renamed to the DTO's full property names. ToList builds the whole list
                    // before it is serialised.
                    var datos = CajaPos.ObtenerCajasSucursal(sucursalId);
                    return Results.Ok(datos.Select(c => new CajaResumenDTO
                    {
                        Id = c.id, Codigo = c.codigo, Descripcion = c.descripcion,
                        AceptaCobranzaCxC = c.acepCobCxC, AceptaDevoluciones = c.acepDev,
                        AceptaGastos = c.acepGas, AceptaPagoProveedores = c.acepPagProv
                    }).ToList());
                });

            app.MapGet("/api/caja/es-supervisor",
                IResult (int usuarioId, int sucursalId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.EsSupervisorCaja(usuarioId, sucursalId) });
                });

            app.MapGet("/api/caja/sesiones-abiertas",
                IResult (int sucursalId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionesAbiertas(sucursalId));
                });

            app.MapGet("/api/caja/cajas-para-punto-venta",
                IResult (int sucursalId, string grupos) =>
                {
                    // grupos is handed to CajaPos exactly as received in the query string; this
                    // handler does not split or check it.
                    return Results.Ok(CajaPos.ObtenerCajasParaPuntoVenta(sucursalId, grupos));
                });

            app.MapGet("/api/caja/cajeros-sucursal",
                IResult (int sucursalId) =>
                {
                    var datos = CajaPos.ObtenerCajerosSucursal(sucursalId);
                    // Each cashier is reduced to its id and name before it is returned.
                    return Results.Ok(datos.Select(c => new CajeroResumenDTO { Id = c.id, Nombre = c.nombre }).ToList());
                });

            app.MapGet("/api/caja/sesion-abierta-cualquier-lado",
                IResult (int usuarioId) =>
                {
                    return Results.Ok(CajaPos.ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioId));
                });

            app.MapPost("/api/caja/{cajaSesionId}/auditar",
                IResult (long cajaSesionId, AuditarCorteRequestDTO req) =>
                {
                    // Permission posArqueoCaja is checked first. A missing body then gets its own
                    // 400 before CajaPos is called.
                    var negado = PermisosApi.Denegado("posArqueoCaja");
                    if (negado != null) return negado;
                    if (req == null) return Results.BadRequest(new ErrorResponseDTO { Mensaje = "Falta el efectivo contado." });
                    try
                    {
                        // The auditing user comes from the shared Sesion.UsuarioActualID, not from
                        // the request. The difference that AuditarCorteAutomatico computes is
                        // returned inside AuditarCorteResultadoDTO.
                        var diferencia = CajaPos.AuditarCorteAutomatico(cajaSesionId, Sesion.UsuarioActualID, req.EfectivoContado, req.Observaciones);
                        return Results.Ok(new AuditarCorteResultadoDTO { Diferencia = diferencia });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
            app.MapPost("/api/caja/auto-cierre/ejecutar",
                IResult () =>
                {
                    // Exige el permiso administrativo.
                    var negado = PermisosApi.Denegado("posCajas");
                    if (negado != null) return negado;
                    // Each session has its own try, so one failing session does not stop the rest
                    // of the batch.
                    var cerradas = new List<long>();
                    var errores = new List<string>();
                    foreach (var cajaSesionId in CajaPos.ObtenerSesionesParaAutoCierre())
                    {
                        try
                        {
                            CajaPos.CerrarCajaAutomatica(cajaSesionId);
                            // The id is recorded only after CerrarCajaAutomatica returns; an
                            // exception skips this line and adds to errores instead.
                            cerradas.Add(cajaSesionId);
                        }
                        catch (Exception ex)
                        {
                            // Example: with sessions 10, 11 and 12, where 11 throws, the reply has
                            // Cerradas = 2, Sesiones = [10, 12] and one error that starts with
                            // "Turno 11: ".
                            errores.Add("Turno " + cajaSesionId.ToString() + ": " + ex.Message);
                        }
                    }
                    // This route answers 200 even when every session failed. Callers must read
                    // Errores to see per-session failures.
                    return Results.Ok(new AutoCierreResultadoDTO { Cerradas = cerradas.Count, Sesiones = cerradas, Errores = errores });
                });

            // ===================== ACCIONES =====================

            app.MapPost("/api/caja/abrir",
                IResult (AbrirCajaRequestDTO req) =>
                {
                    // Every caller needs posCaja. The later identity check depends on who is
                    // calling.
                    var negado = PermisosApi.Denegado("posCaja");
                    if (negado != null) return negado;
                    try
                    {
                        // El supervisor abre la caja a nombre del cajero que elige (CajaAperturaForm).
                        var denegBody = Sesion.EsSuperAdmin || Sesion.EsAdministradorPerfil || Sesion.TienePermiso("autorizaSupervisor") ? null : ValidarUsuarioDeLaSesion(req.UsuarioId);
                        if (denegBody != null) return denegBody;
                        // All opening data is passed to CajaPos as received, including CajaId,
                        // Ficha and Automatica. The new session id comes back as DocumentoId.
                        var id = CajaPos.AbrirCaja(req.SucursalId, req.UsuarioId, req.FondoInicial, req.Observaciones, req.CajaId, req.Ficha, req.Automatica);
                        return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });

            // Politica de caja.
            app.MapGet("/api/caja/politica",
                IResult () =>
                {
                    // Reading the policy needs no permission. Only saving it, on the POST below,
                    // is gated by sisPoliticaCaja.
                    return Results.Ok(PuenteOperativoPos.ObtenerPolitica());
                });

            app.MapPost("/api/caja/politica",
                IResult (PoliticaCajaDTO req) =>
                {
                    var negado = PermisosApi.Denegado("sisPoliticaCaja");
                    if (negado != null) return negado;
                    // The policy DTO goes straight to PuenteOperativoPos. There is no try, so a
                    // failure while saving is not turned into a 400.
                    PuenteOperativoPos.GuardarPolitica(req);
                    return Results.Ok(new ResultadoSimpleDTO { Exito = true, Mensaje = "Politica guardada." });
                });

            // ===================== PUENTE OPERATIVO CAJA ↔ REMISIONES =====================

            // Dice que falta para enlazar la caja POS con el mostrador de Remisiones.
            app.MapGet("/api/caja/enlace-falta",
                IResult () =>
                {
                    // Whatever FaltaParaEnlazar reports is returned as Valor. The client uses it
                    // to see what the caja still needs before it can link to Remisiones.
                    return Results.Ok(new { Valor = PuenteOperativoPos.FaltaParaEnlazar() });
                });

            app.MapGet("/api/caja/es-perfil-de-caja",
                IResult (int usuarioId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.EsPerfilDeCaja(usuarioId) });
                });
            app.MapGet("/api/caja/moneda-codigo",
                IResult (int? cajaId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerMonedaCodigoDeCaja(cajaId) });
                });
            app.MapGet("/api/caja/moneda-predeterminada-id",
                IResult () =>
                {
                    // The default currency id is wrapped in IdResponseDTO under Id, not Valor.
                    return Results.Ok(new IdResponseDTO { Id = CajaPos.ObtenerMonedaPredeterminadaId() });
                });
            app.MapGet("/api/caja/sesion/{sesionId}/efectivo-esperado",
                IResult (long sesionId) =>
                {
                    // The expected cash for the session is calculated by CajaPos at request time
                    // and returned as Valor.
                    return Results.Ok(new { Valor = CajaPos.CalcularEfectivoEsperado(sesionId) });
                });
            app.MapGet("/api/caja/sesion/{sesionId}/usuario-apertura",
                IResult (long sesionId) =>
                {
                    return Results.Ok(new { Valor = CajaPos.ObtenerUsuarioAperturaSesion(sesionId) });
                });
            app.MapPost("/api/caja/cerrar",
                IResult (CerrarCajaRequestDTO req) =>
                {
                    var negado = PermisosApi.Denegado("posCaja");
                    if (negado != null) return negado;
                    // Closing follows the same order as movimiento-manual: first permission
                    // posCaja, then the body's UsuarioId must equal the session user.
                    var denegBody = ValidarUsuarioDeLaSesion(req.UsuarioId);
                    if (denegBody != null) return denegBody;
                    try
                    {
                        // On this route the last argument is always the literal false. The
                        // auto-close path calls CerrarCajaAutomatica instead of this method.
                        var id = CajaPos.CerrarCaja(req.CajaSesionId, req.UsuarioId, req.EfectivoContado, req.Observaciones, req.Denominaciones, req.FichaCajaAjena, req.FichaDiferencia, false);
                        return Results.Ok(new DocumentoIdResponseDTO { DocumentoId = id });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
            // ===================== LECTURAS (segunda tanda: administración y reportes) =====================

            app.MapGet("/api/caja/catalogo",
                IResult () =>
                {
                    // Each admin and report read from here on passes the CajaPos result through
                    // DataTableJson.AJson before it is sent with status 200.
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerCajasCatalogo()));
                });

            app.MapGet("/api/caja/almacenes-por-sucursal",
                IResult (int sucursalId) =>
                {
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerAlmacenesPorSucursal(sucursalId)));
                });

            app.MapGet("/api/caja/cortes",
                IResult (int sucursalId, DateTime desde, DateTime hasta) =>
                {
                    // desde and hasta are required non-nullable DateTime query values. A missing
                    // or unparsable date fails binding before CajaPos is called.
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerCortesCaja(sucursalId, desde, hasta)));
                });

            app.MapGet("/api/caja/sesion/{sesionId}/movimientos",
                IResult (long sesionId) =>
                {
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerMovimientosSesionCaja(sesionId)));
                });

            app.MapGet("/api/caja/movimientos",
                IResult (int? sucursalId, string tipo, string naturaleza, DateTime desde, DateTime hasta) =>
                {
                    // sucursalId is optional here. tipo and naturaleza are passed through as query
                    // strings so CajaPos can filter the movements.
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerMovimientosCaja(sucursalId, tipo, naturaleza, desde, hasta)));
                });

            app.MapGet("/api/caja/sesion/{sesionId}/resumen-movimientos",
                IResult (long sesionId) =>
                {
                    return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerResumenMovimientosSesionCaja(sesionId)));
                });

            app.MapPost("/api/caja/guardar",
                IResult (GuardarCajaRequestDTO req) =>
                {
                    // Saving a caja needs posCajas, the same permission the auto-cierre route
                    // checks.
                    var negado = PermisosApi.Denegado("posCajas");
                    if (negado != null) return negado;
                    try
                    {
                        // A blank HoraAutoCierre leaves the time null. " 23:15 " is trimmed and
                        // becomes 23:15:00. Text that does not parse, such as "abc", is silently
                        // dropped and also leaves null instead of causing a 400.
                        TimeSpan? horaAutoCierre = null;
                        if (!string.IsNullOrWhiteSpace(req.HoraAutoCierre))
                        {
                            TimeSpan hora;
                            if (TimeSpan.TryParse(req.HoraAutoCierre.Trim(), out hora))
                            {
                                horaAutoCierre = hora;
                            }
                        }

                        // The arguments are positional and must follow GuardarCaja's parameter
                        // order. A new caja field means changing the DTO, this call and that
                        // signature together.
                        var res = CajaPos.GuardarCaja(req.Id, req.SucursalId, req.Codigo, req.Descripcion, req.MonedaId, req.EfectivoPermitido, req.EfectivoMinimo,
                                                      req.Activo, req.AceptaCobranzaCxC, req.AceptaDevoluciones, req.AceptaGastos, req.AceptaPagoProveedores, req.AlmacenId,
                                                      req.UsaBascula, req.Cobra, req.VendeACredito, req.ExigeAutorizacionCambioPrecio,
                                                      req.RecordatorioRetiroActivo, req.RecordatorioRetiroMonto, req.RecordatorioRetiroRestrictivo, req.PagareBeneficiario,
                                                      req.Grupo, req.ImpresoraTickets, req.ModoRapido, req.SoloEfectivo, req.AutoApertura, req.AutoCierre,
                                                      horaAutoCierre, req.FondoFijo, req.AnchoTicket, req.ModoKiosco);
                        // The result's id and duplicado are copied to the response, so the client
                        // can tell a duplicate from a saved caja without an error status.
                        return Results.Ok(new GuardarCajaResponseDTO { Id = res.id, Duplicado = res.duplicado });
                    }
                    catch (Exception ex)
                    {
                        return Results.BadRequest(new ErrorResponseDTO { Mensaje = ex.Message });
                    }
                });
        }
    }
}
