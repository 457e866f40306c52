/*
 * Registers the point-of-sale document and sales-report HTTP routes and delegates each one to
 * DocumentosPos, MotorDocumentosPos, ReportesVentasPos or PreciosPos. Routes that change data
 * follow a common order. First PermisosApi.Denegado runs; a non-null result is returned as is.
 * Where a user id comes with the request, it is then compared with Sesion.UsuarioActualID. Finally
 * the call runs inside a try, and any exception becomes a 400 carrying its message in
 * ErrorResponseDTO. Read routes that get tabular results pass them through DataTableJson.AJson,
 * and routes that get a single nullable result answer 404 when it is null.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.VisualBasic.CompilerServices;
using Npgsql;
using System;
using System.Collections.Generic;

namespace TELTAREL
{
    public static class DocumentosEndpoints
    {
        /// <summary>
        /// Every route is added to the application each time this runs, so calling it twice
        /// registers duplicate patterns, which ASP.NET Core reports as ambiguous when a matching
        /// request arrives.
        /// </summary>
        public static void Mapear(WebApplication app)
        {
            // The request DTO is bound from the JSON body. Unlike the confirm, settle and cancel
            // routes, this route does not compare req.UsuarioId with the session user.
            app.MapPost("/api/documentos/venta", (RegistrarVentaRequestDTO req) =>
            {
                // A null from Denegado means the current session may use "posVenta". Any other
                // value is the response to send back unchanged.
                IResult denegado = PermisosApi.Denegado("posVenta");
                IResult result;
                if (denegado is not null)
                {
                    result = denegado;
                }
                else
                {
                    try
                    {
                        // The arguments are passed positionally, so their order must keep matching
                        // RegistrarDocumentoVenta's parameter list; a swap between two parameters
                        // of the same type would still compile.
                        long documentoId = DocumentosPos.RegistrarDocumentoVenta(req.TipoDocumentoCodigo, req.SucursalId, req.AlmacenId, req.ClienteId, req.UsuarioId, req.CajaSesionId, req.MonedaId, req.Lineas, req.Pagos, req.Observaciones, req.DocumentoReferenciaId, req.FechaVencimiento, req.EnviaDomicilio, req.DireccionEntrega, req.FechaEnvio, req.PesoTotal, req.DejarPendientePago, req.IntentoId, req.CobrarDeContado);
                        // On success, only the new document id goes back, wrapped in
                        // RegistrarVentaResponseDTO so the body is a JSON object rather than a
                        // bare number.
                        result = Results.Ok(new RegistrarVentaResponseDTO()
                        {
                            DocumentoId = documentoId
                        });
                    }
                    catch (Exception ex)
                    {
                        // SetProjectError and ClearProjectError update the Visual Basic runtime's
                        // Err state around the handling. Any exception, not only a validation
                        // failure, reaches the client as a 400 with its Message text.
                        ProjectData.SetProjectError(ex);
                        Exception ex2 = ex;
                        result = Results.BadRequest(new ErrorResponseDTO()
                        {
                            Mensaje = ex2.Message
                        });
                        ProjectData.ClearProjectError();
                    }
                }
                return result;
            });

            // Returns the same RegistrarVentaResponseDTO shape as the sale route, so a client can
            // read DocumentoId the same way from either route; a null lookup result gives 404 with
            // no body.
            app.MapGet("/api/documentos/venta/por-intento/{intentoId}", (string intentoId) =>
            {
                long? documentoPorIntento = DocumentosPos.ObtenerDocumentoPorIntento(intentoId);
                IResult result;
                if (!documentoPorIntento.HasValue)
                {
                    result = Results.NotFound();
                }
                else
                {
                    result = Results.Ok(new RegistrarVentaResponseDTO()
                    {
                        DocumentoId = documentoPorIntento.Value
                    });
                }
                return result;
            });

            // Any exception from the lookup, for example for a code that yields no document type,
            // is turned into a 400 with its message instead of a 404.
            app.MapGet("/api/documentos/tipo-documento/{codigo}", (string codigo) =>
            {
                IResult result;
                try
                {
                    result = Results.Ok(MotorDocumentosPos.ObtenerTipoDocumento(codigo));
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    result = Results.BadRequest(new ErrorResponseDTO()
                    {
                        Mensaje = ex2.Message
                    });
                    ProjectData.ClearProjectError();
                }
                return result;
            });

            // id is declared as int, so a path segment that does not parse as an integer is
            // rejected by parameter binding before the handler runs.
            app.MapGet("/api/documentos/tipo-documento-por-id/{id}", (int id) =>
            {
                IResult result;
                try
                {
                    result = Results.Ok(MotorDocumentosPos.ObtenerTipoDocumentoPorId(id));
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    result = Results.BadRequest(new ErrorResponseDTO()
                    {
                        Mensaje = ex2.Message
                    });
                    ProjectData.ClearProjectError();
                }
                return result;
            });

            // desde and hasta are non-nullable DateTime query values, so a request that omits
            // either fails binding. sucursalId and tipoId may be left out and reach
            // ObtenerDocumentos as null.
            app.MapGet("/api/documentos", (int? sucursalId, int? tipoId, DateTime desde, DateTime hasta, string filtro) =>
            {
                IResult denegado = PermisosApi.Denegado("posGestorDocumentos");
                return (denegado is not null) ? denegado : Results.Ok(DataTableJson.AJson(DocumentosPos.ObtenerDocumentos(sucursalId, tipoId, desde, hasta, filtro)));
            });

            // documentoId comes from the path and usuarioId from the query string, since it does
            // not appear in the route template.
            app.MapPost("/api/documentos/{documentoId}/confirmar", (long documentoId, int usuarioId) =>
            {
                IResult denegado = PermisosApi.Denegado("posGestorDocumentos");
                if (denegado is not null)
                {
                    return denegado;
                }
                // A session user id of 0 is treated as no active session. For example, with
                // session user 7 and usuarioId=9 in the query, the request gets "Sesion invalida."
                // before ConfirmarDocumento is reached.
                if (Sesion.UsuarioActualID == 0 || usuarioId != Sesion.UsuarioActualID)
                {
                    return Results.BadRequest(new ErrorResponseDTO() { Mensaje = "Sesion invalida." });
                }
                IResult result;
                try
                {
                    MotorDocumentosPos.ConfirmarDocumento(documentoId, usuarioId);
                    result = Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    result = Results.BadRequest(new ErrorResponseDTO()
                    {
                        Mensaje = ex2.Message
                    });
                    ProjectData.ClearProjectError();
                }
                return result;
            });

            // This route has no permission check. Omitted optional flags become false through
            // GetValueOrDefault, so leaving out ordenProcesoExacto behaves like sending false.
            // ordenProcesoMaximo is a non-nullable int and must be supplied.
            app.MapGet("/api/documentos/buscar-cadena", (string procesoNegocio, int ordenProcesoMaximo, string columnaTercero, int? terceroId, bool? ordenProcesoExacto, bool? filtrarAlmacenPropio, bool? filtrarAlmacenViaReferencia, int? restringirSucursalId, string filtro) => Results.Ok(DataTableJson.AJson(DocumentosPos.BuscarDocumentoCadena(procesoNegocio, ordenProcesoMaximo, columnaTercero, terceroId, ordenProcesoExacto.GetValueOrDefault(), filtrarAlmacenPropio.GetValueOrDefault(), filtrarAlmacenViaReferencia.GetValueOrDefault(), restringirSucursalId, filtro))));

            // A null DTO from ObtenerTicketPendiente becomes 404; any other result is serialized
            // as is.
            app.MapGet("/api/documentos/{documentoId}/ticket-pendiente", delegate (long documentoId)
            {
                TicketPendienteDTO ticketPendienteDTO = DocumentosPos.ObtenerTicketPendiente(documentoId);
                IResult result;
                if (ticketPendienteDTO is null)
                {
                    result = Results.NotFound();
                }
                else
                {
                    result = Results.Ok(ticketPendienteDTO);
                }
                return result;
            });

            // The detail rows come back as a DataTable and are converted with DataTableJson.AJson.
            // Exceptions are not caught here.
            app.MapGet("/api/documentos/{documentoId}/detalle-ticket", (long documentoId) => Results.Ok(DataTableJson.AJson(DocumentosPos.ObtenerDetalleTicket(documentoId))));

            // This uses the same guard order as confirmation: the "posVenta" permission first,
            // then the user id from the body must equal the non-zero session user, and only then
            // does the settlement run.
            app.MapPost("/api/documentos/liquidar-ticket-pendiente", delegate (LiquidarTicketPendienteRequestDTO req)
            {
                IResult denegado = PermisosApi.Denegado("posVenta");
                if (denegado is not null)
                {
                    return denegado;
                }
                if (Sesion.UsuarioActualID == 0 || req.UsuarioId != Sesion.UsuarioActualID)
                {
                    return Results.BadRequest(new ErrorResponseDTO() { Mensaje = "Sesion invalida." });
                }
                IResult result;
                try
                {
                    // On success the response is an empty 200; a failure inside
                    // LiquidarTicketPendiente comes back as a 400 with its message.
                    DocumentosPos.LiquidarTicketPendiente(req.DocumentoId, req.CajaSesionId, req.Pagos, req.UsuarioId);
                    result = Results.Ok();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    result = Results.BadRequest(new ErrorResponseDTO()
                    {
                        Mensaje = ex2.Message
                    });
                    ProjectData.ClearProjectError();
                }
                return result;
            });

            // folio is bound as a long path value, so a non-numeric folio fails binding instead of
            // reaching BuscarPorFolio.
            app.MapGet("/api/documentos/buscar-por-folio/{folio}", (long folio) => Results.Ok(DataTableJson.AJson(DocumentosPos.BuscarPorFolio(folio))));

            app.MapGet("/api/documentos/{documentoId}/consulta", (long documentoId) =>
            {
                IResult result;
                try
                {
                    // Unlike the other single-document reads, this one catches exceptions and maps
                    // them to 400, and it does not map a null result to 404.
                    result = Results.Ok(DocumentosPos.ObtenerDocumentoParaConsulta(documentoId));
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    result = Results.BadRequest(new ErrorResponseDTO()
                    {
                        Mensaje = ex2.Message
                    });
                    ProjectData.ClearProjectError();
                }
                return result;
            });

            app.MapPost("/api/documentos/cancelar-venta", delegate (CancelarVentaRequestDTO req)
            {
                // The result of Denegado for "posVentaCancelar" is returned unchanged. The later
                // Sesion.TienePermiso check on the same permission name answers with a 400 and a
                // specific message instead.
                IResult denegado = PermisosApi.Denegado("posVentaCancelar");
                IResult result;
                if (denegado is not null)
                {
                    result = denegado;
                }
                else
                {
                    int uSUARIO_ActualID = Sesion.UsuarioActualID;
                    int usuarioId = req.UsuarioId;
                    // The cancel request is rejected when no session user exists (id 0) or when
                    // the body's UsuarioId names a different user than the session.
                    if (uSUARIO_ActualID == 0 || usuarioId != uSUARIO_ActualID)
                    {
                        result = Results.BadRequest(new ErrorResponseDTO()
                        {
                            Mensaje = "Sesion invalida."
                        });
                    }
                    else if (!Sesion.TienePermiso("posVentaCancelar"))
                    {
                        result = Results.BadRequest(new ErrorResponseDTO()
                        {
                            Mensaje = "No tienes permiso para cancelar documentos de venta."
                        });
                    }
                    else
                    {
                        try
                        {
                            // The id returned by CancelarVenta is sent back in the same response
                            // DTO the sale route uses.
                            long documentoId = DocumentosPos.CancelarVenta(req.DocumentoId, req.UsuarioId, req.Motivo, req.CajaSesionId);
                            result = Results.Ok(new RegistrarVentaResponseDTO()
                            {
                                DocumentoId = documentoId
                            });
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception ex2 = ex;
                            result = Results.BadRequest(new ErrorResponseDTO()
                            {
                                Mensaje = ex2.Message
                            });
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                return result;
            });

            // These /api/ventas report routes have no permission or session checks. Each passes
            // its query values straight through and converts the resulting table with
            // DataTableJson.AJson.
            app.MapGet("/api/ventas/consulta", (int? clienteId, string estatus, DateTime desde, DateTime hasta, long? folio, string tipoCodigo, string filtro) => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerVentasParaConsulta(clienteId, estatus, desde, hasta, folio, tipoCodigo, filtro))));

            app.MapGet("/api/ventas/tipos-para-combo", () => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerTiposVentaParaCombo())));

            app.MapGet("/api/ventas/reportes/por-cliente", (DateTime desde, DateTime hasta, int? clienteId) => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerVentasPorCliente(desde, hasta, clienteId))));

            app.MapGet("/api/ventas/reportes/por-articulo", (DateTime desde, DateTime hasta, string filtro) => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerVentasPorArticulo(desde, hasta, filtro))));

            // corte is a required DateTime. clienteId is optional and reaches the report as null
            // when absent.
            app.MapGet("/api/ventas/reportes/antiguedad-saldos", (DateTime corte, int? clienteId) => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerAntiguedadSaldosCliente(corte, clienteId))));

            app.MapGet("/api/ventas/reportes/pendientes", (string modo, int? clienteId) => Results.Ok(DataTableJson.AJson(ReportesVentasPos.ObtenerPendientesVenta(modo, clienteId))));

            // A null client info result gives 404, so a client can tell an unknown client apart
            // from one that exists but has empty data.
            app.MapGet("/api/documentos/cliente-info/{clienteId}", delegate (int clienteId)
            {
                ClienteInfoDocumentoDTO clienteInfoDocumentoDTO = DocumentosPos.ObtenerClienteInfoParaDocumento(clienteId);
                IResult result;
                if (clienteInfoDocumentoDTO is null)
                {
                    result = Results.NotFound();
                }
                else
                {
                    result = Results.Ok(clienteInfoDocumentoDTO);
                }
                return result;
            });

            // The price is wrapped in DecimalResponseDTO so the JSON body is an object with Valor
            // rather than a bare number. This shape is shared by the discount and credit-balance
            // routes below.
            app.MapGet("/api/documentos/precio-venta", (int articuloId, int sucursalId, int listaPrecioId, decimal cantidad) => Results.Ok(new DecimalResponseDTO()
            {
                Valor = PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, cantidad)
            }));

            app.MapGet("/api/documentos/descuento-cascada-cliente/{clienteId}", (int clienteId) => Results.Ok(new DecimalResponseDTO()
            {
                Valor = DocumentosPos.CalcularDescuentoCascadaCliente(clienteId)
            }));

            app.MapGet("/api/documentos/saldo-cliente-credito/{clienteId}", (int clienteId) => Results.Ok(new DecimalResponseDTO()
            {
                Valor = DocumentosPos.ObtenerSaldoClienteCredito(clienteId)
            }));

            app.MapGet("/api/documentos/precio-lista-costo", (int articuloId, int sucursalId, int listaPrecioId) => Results.Ok(DocumentosPos.ObtenerPrecioListaYCostoVenta(articuloId, sucursalId, listaPrecioId)));

            app.MapGet("/api/documentos/lineas-disponibles-venta/{documentoId}", (long documentoId, int sucursalId, int listaPrecioId) => Results.Ok(DocumentosPos.ObtenerLineasDisponiblesParaJalarVenta(documentoId, sucursalId, listaPrecioId)));

            // The line list is bound from the JSON body, which is why this read-style calculation
            // uses POST.
            app.MapPost("/api/documentos/calcular-detalle-venta-lote", (List<LineaVentaDTO> lineas) => Results.Ok(DocumentosPos.CalcularDetalleVentaLote(lineas)));

            app.MapPost("/api/documentos/pesos-unitarios", (List<int> articuloIds) => Results.Ok(DocumentosPos.ObtenerPesosUnitarios(articuloIds)));

            app.MapGet("/api/documentos/existencia-escalas-venta", (int articuloId, int almacenId, int sucursalId, int listaPrecioId) => Results.Ok(DocumentosPos.ObtenerExistenciaYEscalasParaVenta(articuloId, almacenId, sucursalId, listaPrecioId)));

            // The request uses a body DTO because it carries LineasYaEnCarrito, the lines already
            // in the cart, alongside the article, warehouse, captured quantity and unit.
            app.MapPost("/api/documentos/datos-alta-carrito", (DatosAltaCarritoRequestDTO req) => Results.Ok(DocumentosPos.ObtenerDatosParaAltaCarrito(req.ArticuloId, req.AlmacenId, req.CantidadCapturada, req.UnidadId, req.LineasYaEnCarrito)));

            // unidadId may be omitted and reaches ObtenerPrecioParaCantidadEnUnidad as null, while
            // the other four query values are required by binding.
            app.MapGet("/api/documentos/precio-para-cantidad-en-unidad", (int articuloId, int sucursalId, int listaPrecioId, decimal cantidad, int? unidadId) => Results.Ok(new DecimalResponseDTO()
            {
                Valor = DocumentosPos.ObtenerPrecioParaCantidadEnUnidad(articuloId, sucursalId, listaPrecioId, cantidad, unidadId)
            }));
        }
    }
}
