' Exposes the HTTP API for accounts receivable (CxC), accounts payable (CxP) and the shared
' collection operations, and delegates the business work to the CxCPos, CxPPos,
' CobranzaOperacionesPos, ReportesCobranzaPos, LedgerCobranzaPos, EstadoCuentaArbolPos and
' TesoreriaPos modules. Calling Mapear once on the WebApplication registers all routes; after
' that, each request runs one lambda. A typical write handler first runs permission checks, where
' a non-Nothing result from PermisosApi is returned unchanged. It then checks that the user id in
' the body matches the session user, calls the domain module, and wraps the result in a small DTO.
' Handlers that receive a family string pass it through ResolverFamilia and build family-specific
' permission names with PermisoDeFamilia. Exceptions inside a handler's Try become a 400 whose
' ErrorResponseDTO carries the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports RPN
Imports TELTAREL.Data

Namespace TELTAREL
Public Module CxCCxPEndpoints

    ''' <summary>
    ''' Registers every route on the given app. Minimal API binding fills the lambda parameters:
    ''' names in braces come from the path, DTO parameters come from the JSON body, and other simple
    ''' parameters come from the query string. If binding fails, for example a non-numeric id in the
    ''' path, the request ends before the lambda runs.
    ''' </summary>
    Public Sub Mapear(ByVal app As WebApplication)

        ' Documentos abiertos de un cliente (para el modal de pago de cliente).
        app.MapGet("/api/cxc/documentos-abiertos/{clienteId}",
            Function(clienteId As Integer) As IResult
                ' The client id comes from the route segment, and the list from CxCPos is returned
                ' as JSON without any further shaping.
                Dim lista = CxCPos.ObtenerDocumentosAbiertosCliente(clienteId)
                Return Results.Ok(lista)
            End Function)

        ' Registra un cargo (cuenta por cobrar) a nombre de un cliente.
        app.MapPost("/api/cxc/cargo",
            Function(req As RegistrarCargoRequestDTO) As IResult
                ' The permission check runs before the user-match check, so a caller without
                ' "cxcCargo" gets the permission response even when the user id is also wrong.
                Dim negado = PermisosApi.Denegado("cxcCargo")
                If negado IsNot Nothing Then Return negado

                ' A non-Nothing result ends the request with that response, so the charge is
                ' recorded only after both checks have returned Nothing.
                Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If suplantacion IsNot Nothing Then Return suplantacion

                Try
                    ' EntidadId is used as the client id, and the sixth argument is always Nothing
                    ' from this route. Any exception from the call is turned into a 400 below, so
                    ' the caller sees the domain error text in Mensaje.
                    Dim docId = CxCPos.RegistrarCargoCliente(
                        req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, Nothing, req.Fecha, req.FechaVencimiento)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Registra un cobro (abono / recibo de caja) de un cliente.
        app.MapPost("/api/cxc/cobro",
            Function(req As RegistrarCobroRequestDTO) As IResult
                ' Cobro fuera del sistema: NO deja movimiento en caja/tesoreria.
                ' Requiere el permiso de excepcion especial.
                If req.FueraDelSistema Then
                    ' The extra permission is required only on the off-system path; normal
                    ' collections skip straight to the cash-session check below.
                    Dim negadoFuera = PermisosApi.Denegado("cxcCobroFuera")
                    If negadoFuera IsNot Nothing Then Return negadoFuera
                    ' These three fields are cleared on the bound request object itself. The later
                    ' DenegadoSalvoCaja call therefore sees no cash session, the contingency block
                    ' is skipped, and the operation date stays Nothing.
                    req.CajaSesionId = Nothing
                    req.RepositorioFinancieroId = Nothing
                    req.Contingencia = Nothing
                End If

                ' Receives the branch, the possibly cleared cash session id, and the operation and
                ' permission codes for collections. It must stay after the off-system block so it
                ' sees the cleared CajaSesionId.
                Dim negado = PermisosApi.DenegadoSalvoCaja(req.SucursalId, req.CajaSesionId,
                    "COBRANZA", "posCajaCobros", "cxcCobranza")
                If negado IsNot Nothing Then Return negado

                Try
                    ' Converts each requested application into a (DocumentoId, Importe) tuple, the
                    ' shape that CxCPos.RegistrarCobro takes. If Aplicaciones is Nothing, Select
                    ' throws inside the Try and the caller gets a 400. The batch-adjustment route
                    ' instead substitutes an empty list.
                    Dim aplicaciones = req.Aplicaciones _
                        .Select(Function(a) New Tuple(Of Long, Decimal)(a.DocumentoId, a.Importe)) _
                        .ToList()
                    ' Cobro offline: la fecha la trae el mostrador.
                    Dim fechaOp As DateTime? = Nothing
                    ' Only an offline (contingency) collection gets an explicit operation date. It
                    ' is derived from the shift, tagged "COBRO", and uses the sum of the payment
                    ' lines. For example, payments of 100 and 50.25 pass 150.25.
                    If req.Contingencia IsNot Nothing Then
                        fechaOp = ContingenciaVentaPos.FechaDeOperacionDeTurno(
                            req.Contingencia, "COBRO", req.CajaSesionId, req.UsuarioId,
                            req.Pagos.Sum(Function(p) p.Importe))
                    End If
                    ' The two flags are derived from FueraDelSistema and always opposite. A normal
                    ' collection passes True and then False, and an off-system one passes False
                    ' and then True. The literal 0 and the Nothing argument are fixed for this
                    ' route.
                    Dim docId = CxCPos.RegistrarCobro(
                        req.ClienteId, req.SucursalId, req.UsuarioId,
                        req.Pagos, aplicaciones,
                        req.CajaSesionId, req.RepositorioFinancieroId, req.CuentaContableCxCId, Nothing,
                        fechaOp, Not req.FueraDelSistema, 0, req.FueraDelSistema)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Desaplica una aplicacion (cobro), restaurando el saldo del cargo.
        app.MapPost("/api/cxc/desaplicar",
            Function(req As DesaplicarAplicacionRequestDTO) As IResult
                ' Reversing a collection application needs "cxcCobranza". The returned decimal is
                ' sent back in Valor as the amount that was unapplied.
                Dim negado = PermisosApi.Denegado("cxcCobranza")
                If negado IsNot Nothing Then Return negado

                Try
                    Dim importe = CxCPos.DesaplicarAplicacion(
                        req.DocumentoAplicacionId, req.DocumentoCargoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = importe})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cancela un cobro (abono / recibo de caja) de un cliente.
        app.MapPost("/api/cxc/cobro/cancelar",
            Function(req As CancelarConMotivoRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxcCancelarCobro")
                If negado IsNot Nothing Then Return negado
                ' Checks inline against Sesion.UsuarioActualID instead of through
                ' UsuarioNoCoincide. Results.Json with statusCode 403 lets the response still
                ' carry an ErrorResponseDTO body.
                If req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                End If

                Try
                    ' The session check above has already passed, so req.UsuarioId here equals the
                    ' session user.
                    Dim docId = CxCPos.CancelarCobro(req.DocumentoId, req.UsuarioId, req.Motivo)
                    ' DondeQuedoElDinero is looked up by the original document id after the
                    ' cancellation returns, and its text travels in Mensaje. It runs inside the
                    ' same Try, so an exception from it is also reported as a 400.
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId, .Mensaje = TesoreriaPos.DondeQuedoElDinero(req.DocumentoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Destinos validos para cambiar la forma de pago de un cobro.
        app.MapGet("/api/cxc/cobro/{id}/destinos-forma-pago",
            Function(id As Long) As IResult
                Dim negado = PermisosApi.Denegado("cxcCambiarFormaPago")
                If negado IsNot Nothing Then Return negado
                Try
                    ' The id comes from the route as a Long, and the list of allowed destinations
                    ' is returned as is.
                    Return Results.Ok(CxCPos.DestinosCambioFormaPago(id))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cambia la forma de pago de un cobro ya registrado, sin cancelarlo.
        app.MapPost("/api/cxc/cobro/forma-pago",
            Function(req As CambiarFormaPagoCobroRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxcCambiarFormaPago")
                If negado IsNot Nothing Then Return negado
                If req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                End If
                Try
                    ' Changes the payment method in place. The returned value is a description of
                    ' where the money ended up.
                    Dim destino = CxCPos.CambiarFormaPagoCobro(
                        req.DocumentoId, req.FormaPagoId, req.RepositorioId, req.TerminalId,
                        req.Referencia, req.Motivo, req.UsuarioId)
                    ' The response echoes the request's document id, because the cobro is not
                    ' replaced, and it puts the destination text in Mensaje.
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = req.DocumentoId, .Mensaje = destino})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cancela un cargo de un cliente.
        app.MapPost("/api/cxc/cargo/cancelar",
            Function(req As CancelarConMotivoRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxcCancelarCargo")
                If negado IsNot Nothing Then Return negado
                If req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                End If

                Try
                    ' Same guard sequence as cancelling a collection: permission, then an inline
                    ' session-user match, then the domain call.
                    Dim docId = CxCPos.CancelarCargoCliente(req.DocumentoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Fija el limite y plazo de credito de un cliente desde la cuenta por cobrar.
        app.MapPost("/api/cxc/credito-cliente",
            Function(req As CreditoClienteRequestDTO) As IResult
                ' Credit limits are guarded by the client-catalog permissions, not by a CxC
                ' permission.
                Dim negado = PermisosApi.Denegado("posClientes", "posCatalogoClientes")
                If negado IsNot Nothing Then Return negado

                Try
                    ' FijarCreditoCliente returns nothing here, so the response echoes the
                    ' requested limit in Valor rather than a value read back.
                    CxCPos.FijarCreditoCliente(req.ClienteId, req.Limite, req.PlazoDias)
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = req.Limite})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Completa los vencimientos y devuelve cuantos se completaron. Si llega
        ' un clienteId la pasada se limita a ese cliente; sin cuerpo JSON la
        ' peticion sigue funcionando y barre todo.
        app.MapPost("/api/cxc/vencimientos/completar",
            Function(req As CompletarVencimientosRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxcAjusteSaldo")
                If negado IsNot Nothing Then Return negado
                Try
                    ' When there is no body, req is Nothing and the call receives a null Integer?
                    ' meaning "all clients". The CType spells out that first branch as an empty
                    ' Integer? so the If expression has the nullable type. The count is returned
                    ' as a decimal in Valor.
                    Dim total = CxCPos.CompletarVencimientos(If(req Is Nothing, CType(Nothing, Integer?), req.ClienteId))
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = total})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Documentos abiertos de un proveedor (para el modal de pago a proveedor).
        app.MapGet("/api/cxp/documentos-abiertos/{proveedorId}",
            Function(proveedorId As Integer) As IResult
                ' Supplier counterpart of the open-documents route. The supplier id comes from the
                ' path and the list is returned unchanged.
                Dim lista = CxPPos.ObtenerDocumentosAbiertosProveedor(proveedorId)
                Return Results.Ok(lista)
            End Function)

        ' Saldo a favor (credito disponible) de un cliente.
        app.MapGet("/api/cxc/saldo-a-favor/{clienteId}",
            Function(clienteId As Integer) As IResult
                ' Returns whatever CxCPos reports as the client's available credit balance, with
                ' no wrapping DTO.
                Return Results.Ok(CxCPos.ObtenerSaldoAFavorCliente(clienteId))
            End Function)

        ' Saldo a favor (credito disponible) de un proveedor.
        app.MapGet("/api/cxp/saldo-a-favor/{proveedorId}",
            Function(proveedorId As Integer) As IResult
                ' Supplier mirror of the route above.
                Return Results.Ok(CxPPos.ObtenerSaldoAFavorProveedor(proveedorId))
            End Function)

        ' Registra un cargo (cuenta por pagar) a nombre de un proveedor.
        app.MapPost("/api/cxp/cargo",
            Function(req As RegistrarCargoRequestDTO) As IResult
                ' Several permission names are passed, and the decision about them is left to
                ' PermisosApi.
                Dim negado = PermisosApi.Denegado("cxpCargo", "cxpAnticipo", "cxpPago")
                If negado IsNot Nothing Then Return negado

                Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If suplantacion IsNot Nothing Then Return suplantacion

                Try
                    ' EntidadId is used as the supplier id. The argument order matches the client
                    ' charge, including the Nothing in sixth position.
                    Dim docId = CxPPos.RegistrarCargoProveedor(
                        req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, Nothing, req.Fecha, req.FechaVencimiento)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cancela un cargo manual de un proveedor.
        app.MapPost("/api/cxp/cargo/cancelar",
            Function(req As CancelarConMotivoRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxpCancelarCargo")
                If negado IsNot Nothing Then Return negado

                ' Here the user match goes through PermisosApi.UsuarioNoCoincide, whereas the
                ' supplier-payment cancellation below compares with the session inline.
                Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If suplantacion IsNot Nothing Then Return suplantacion

                Try
                    ' Only manual supplier charges are cancelled through this call.
                    Dim docId = CxPPos.CancelarCargoProveedorManual(req.DocumentoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cancela un pago a proveedor.
        ' Indica DONDE QUEDO el dinero (tesoreria) para el alerta del front.
        app.MapPost("/api/cxp/pago/cancelar",
            Function(req As CancelarConMotivoRequestDTO) As IResult
                Dim negado = PermisosApi.Denegado("cxpCancelarPago")
                If negado IsNot Nothing Then Return negado
                ' Inline session-user check, with the same 403 JSON body as the CxC cancellations.
                If req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                End If

                Try
                    Dim docId = CxPPos.CancelarPagoProveedor(req.DocumentoId, req.UsuarioId, req.Motivo)
                    ' As with collections, the treasury location text is looked up after the
                    ' cancellation and returned in Mensaje for the front-end alert.
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId, .Mensaje = TesoreriaPos.DondeQuedoElDinero(req.DocumentoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Registra un pago a un proveedor.
        app.MapPost("/api/cxp/pago",
            Function(req As RegistrarPagoProveedorRequestDTO) As IResult
                ' Pago fuera del sistema: sin impacto en caja/tesoreria.
                ' Requiere permiso de excepcion.
                If req.FueraDelSistema Then
                    ' Off-system supplier payments need "cxpPagoFuera", and the following lines
                    ' clear the cash, repository and contingency fields on the request.
                    Dim negadoFuera = PermisosApi.Denegado("cxpPagoFuera")
                    If negadoFuera IsNot Nothing Then Return negadoFuera
                    req.CajaSesionId = Nothing
                    req.RepositorioFinancieroId = Nothing
                    req.Contingencia = Nothing
                End If

                ' Uses the supplier-payment operation and permission codes. Because it comes after
                ' the block above, an off-system payment reaches it with no cash session.
                Dim negado = PermisosApi.DenegadoSalvoCaja(req.SucursalId, req.CajaSesionId,
                    "PAGO_PROVEEDORES", "posCajaPagoProveedores", "cxpPago")
                If negado IsNot Nothing Then Return negado

                Try
                    ' Builds the same (DocumentoId, Importe) tuples as the collection route. A
                    ' Nothing list throws inside the Try and becomes a 400.
                    Dim aplicaciones = req.Aplicaciones _
                        .Select(Function(a) New Tuple(Of Long, Decimal)(a.DocumentoId, a.Importe)) _
                        .ToList()
                    ' Pago offline: la fecha la trae el mostrador.
                    Dim fechaOp As DateTime? = Nothing
                    If req.Contingencia IsNot Nothing Then
                        ' Unlike the collection route, the amount for the shift date is the sum of
                        ' the application amounts, because supplier payments carry no separate
                        ' payment lines. For example, applications of 300 and 200 pass 500 with
                        ' tag "PAGO_PROV".
                        fechaOp = ContingenciaVentaPos.FechaDeOperacionDeTurno(
                            req.Contingencia, "PAGO_PROV", req.CajaSesionId, req.UsuarioId,
                            aplicaciones.Sum(Function(a) a.Item2))
                    End If
                    ' The argument order differs from RegistrarCobro: the financial repository
                    ' comes before the user, and the Nothing and False literals are fixed here.
                    ' FueraDelSistema is passed last.
                    Dim docId = CxPPos.RegistrarPagoProveedor(
                        req.ProveedorId, req.SucursalId, req.RepositorioFinancieroId, req.UsuarioId,
                        aplicaciones, req.Concepto, req.CuentaContableCxPId, req.CajaSesionId,
                        Nothing, False, fechaOp, req.FueraDelSistema)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Desaplica una aplicacion (pago a proveedor), restaurando el saldo del cargo.
        app.MapPost("/api/cxp/desaplicar",
            Function(req As DesaplicarAplicacionRequestDTO) As IResult
                ' Reversing a supplier-payment application is guarded by "cxpPago", and the
                ' unapplied amount comes back in Valor.
                Dim negado = PermisosApi.Denegado("cxpPago")
                If negado IsNot Nothing Then Return negado

                Try
                    Dim importe = CxPPos.DesaplicarAplicacion(
                        req.DocumentoAplicacionId, req.DocumentoCargoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = importe})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Catalogo de clientes para llenar combos de la cuenta por cobrar.
        app.MapGet("/api/cxc/clientes-para-combo",
            Function() As IResult
                ' Data-access results that are DataTables go through DataTableJson.AJson before
                ' being returned, here and in the catalog, report and ledger routes below.
                Return Results.Ok(DataTableJson.AJson(CxCPos.ObtenerClientesParaCombo()))
            End Function)

        ' Combo de formas de pago de contado para cobrar; cajaId es opcional.
        app.MapGet("/api/cxc/formas-pago-contado-para-combo",
            Function(cajaId As Integer?) As IResult
                ' cajaId is an optional query value; when it is absent, Nothing is passed on.
                Return Results.Ok(DataTableJson.AJson(CxCPos.ObtenerFormasPagoContadoParaCombo(cajaId)))
            End Function)

        ' Combo de repositorios financieros para la captura de cobro/pago.
        app.MapGet("/api/cxc/repositorios-para-combo",
            Function() As IResult
                Return Results.Ok(DataTableJson.AJson(CxCPos.ObtenerRepositoriosParaCombo()))
            End Function)

        ' Catalogo de clientes con filtro de texto y banderas de facturacion.
        app.MapGet("/api/cxc/catalogo-clientes",
            Function(filtro As String, soloNoListosFacturar As Boolean?, soloListosFacturar As Boolean?, soloPendientesValidar As Boolean?) As IResult
                ' Missing flag query values become False through GetValueOrDefault. For example,
                ' ?soloListosFacturar=true calls with False, True, False. The filter text may be
                ' Nothing when it is not sent.
                Return Results.Ok(DataTableJson.AJson(CxCPos.ObtenerCatalogoClientes(filtro, soloNoListosFacturar.GetValueOrDefault(), soloListosFacturar.GetValueOrDefault(), soloPendientesValidar.GetValueOrDefault())))
            End Function)

        ' Id del documento de venta por su folio. Devuelve 404 si no hay
        ' documento con ese folio.
        app.MapGet("/api/cxc/venta-por-folio/{folio}",
            Function(folio As Long) As IResult
                ' BuscarVentaPorFolio returns a nullable id, and an empty result maps to a 404
                ' with no body.
                Dim id = CxCPos.BuscarVentaPorFolio(folio)
                If Not id.HasValue Then Return Results.NotFound()
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id.Value})
            End Function)

        ' Aplicaciones de una venta (pagos/cobros que la liquidan), solo lectura.
        app.MapGet("/api/cxc/venta/{ventaId}/aplicaciones",
            Function(ventaId As Long) As IResult
                ' Read-only list of the applications that settle the sale with the given id.
                Return Results.Ok(DataTableJson.AJson(CxCPos.ObtenerAplicacionesDeVenta(ventaId)))
            End Function)

        ' Catalogo de proveedores para llenar combos de la cuenta por pagar.
        app.MapGet("/api/cxp/proveedores-para-combo",
            Function() As IResult
                Return Results.Ok(DataTableJson.AJson(CxPPos.ObtenerProveedoresParaCombo()))
            End Function)

        ' Catalogo de proveedores con filtro de texto.
        app.MapGet("/api/cxp/catalogo-proveedores",
            Function(filtro As String) As IResult
                Return Results.Ok(DataTableJson.AJson(CxPPos.ObtenerCatalogoProveedores(filtro)))
            End Function)

        ' Id del documento de cargo por su folio. Devuelve 404 si no existe.
        app.MapGet("/api/cxp/cargo-por-folio/{folio}",
            Function(folio As Long) As IResult
                ' Same folio lookup pattern as sales, but for supplier charges.
                Dim id = CxPPos.BuscarCargoPorFolio(folio)
                If Not id.HasValue Then Return Results.NotFound()
                Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id.Value})
            End Function)

        ' Aplicaciones de un cargo de proveedor (pagos que lo liquidaron).
        app.MapGet("/api/cxp/cargo/{cargoId}/aplicaciones",
            Function(cargoId As Long) As IResult
                ' Lists the payments applied to the supplier charge whose id is in the path.
                Return Results.Ok(DataTableJson.AJson(CxPPos.ObtenerAplicacionesDeCargo(cargoId)))
            End Function)

        ' Registra un anticipo. La familia ("CLIENTE" / "PROVEEDOR") viaja en el
        ' cuerpo y el servidor exige el permiso de esa familia.
        app.MapPost("/api/cobranza/anticipo",
            Function(req As RegistrarAnticipoRequestDTO) As IResult
                Try
                    ' All checks sit inside the Try, so an unknown family string from
                    ' ResolverFamilia becomes a 400 instead of an unhandled error. The first check
                    ' names both anticipo permissions before the family is known.
                    Dim negado = PermisosApi.Denegado("cxcAnticipo", "cxpAnticipo")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    ' Once the family is known, its specific permission is required. For example,
                    ' Familia "proveedor" resolves to Proveedor and requires "cxpAnticipo".
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "Anticipo"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' The same RegistrarAnticipo call serves both families. The resolved enum
                    ' picks the side, and the last argument is always Nothing from this route.
                    Dim docId = CobranzaOperacionesPos.RegistrarAnticipo(
                        fam, req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.Importe, req.Concepto, req.FormaPagoId,
                        req.CajaSesionId, req.RepositorioFinancieroId, Nothing)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Anticipos con saldo disponible para aplicar a un cargo de la misma entidad.
        app.MapGet("/api/cobranza/anticipos-disponibles",
            Function(familia As String, entidadId As Integer) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' The family-specific anticipo permission is passed together with the family's
                    ' general collection or payment permission, chosen by the same Cliente test
                    ' used elsewhere.
                    Dim negado = PermisosApi.Denegado(PermisoDeFamilia(fam, "Anticipo"),
                        If(fam = FamiliaCobranza.Cliente, "cxcCobranza", "cxpPago"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(CobranzaOperacionesPos.ObtenerAnticiposDisponibles(fam, entidadId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Aplica un anticipo a los cargos elegidos.
        app.MapPost("/api/cobranza/anticipo/aplicar",
            Function(req As AplicarAnticipoRequestDTO) As IResult
                Try
                    Dim negado = PermisosApi.Denegado("cxcAnticipo", "cxpAnticipo")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "Anticipo"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' Same tuple conversion as the other application routes. A Nothing list throws
                    ' and is reported as a 400.
                    Dim aplicaciones = req.Aplicaciones _
                        .Select(Function(a) New Tuple(Of Long, Decimal)(a.DocumentoId, a.Importe)).ToList()
                    ' The decimal returned by AplicarAnticipo is sent back in Valor as the amount
                    ' applied.
                    Dim aplicado = CobranzaOperacionesPos.AplicarAnticipo(fam, req.AnticipoId, req.UsuarioId, aplicaciones)
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = aplicado})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Aplicaciones de UN anticipo: a que documentos y por que importe se aplico.
        app.MapGet("/api/cobranza/anticipo/{anticipoId}/aplicaciones",
            Function(anticipoId As Long, familia As String) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' Accepts the family's anticipo permission or its anticipo-report permission,
                    ' both built from the resolved family. For example, Cliente yields
                    ' "cxcAnticipo" and "cxcRepAnticipos".
                    Dim negado = PermisosApi.Denegado(PermisoDeFamilia(fam, "Anticipo"),
                        PermisoDeFamilia(fam, "RepAnticipos"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(DataTableJson.AJson(CobranzaOperacionesPos.ObtenerAplicacionesDeAnticipo(fam, anticipoId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Desaplica una aplicacion de anticipo: el importe vuelve a ser saldo
        ' disponible del anticipo.
        app.MapPost("/api/cobranza/anticipo/desaplicar",
            Function(req As DesaplicarAnticipoRequestDTO) As IResult
                Try
                    Dim negado = PermisosApi.Denegado("cxcAnticipo", "cxpAnticipo")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "Anticipo"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' Takes the anticipo and the target document, and returns the amount that
                    ' became available again on the anticipo.
                    Dim importe = CobranzaOperacionesPos.DesaplicarAnticipo(fam,
                        req.AnticipoId, req.DocumentoId, req.UsuarioId, req.Motivo)
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = importe})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Registra una bonificacion sobre un documento de referencia, por familia
        ' (CXC = cliente, CXP = proveedor).
        app.MapPost("/api/cobranza/bonificacion",
            Function(req As RegistrarBonificacionRequestDTO) As IResult
                Try
                    ' Follows the anticipo pattern: a check with both family permission names,
                    ' family resolution, the family-specific "Bonificacion" permission, then the
                    ' user match.
                    Dim negado = PermisosApi.Denegado("cxcBonificacion", "cxpBonificacion")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "Bonificacion"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' The last two arguments are always Nothing from this route.
                    Dim docId = CobranzaOperacionesPos.RegistrarBonificacion(
                        fam, req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.DocumentoReferenciaId, req.Importe, req.Concepto, Nothing, Nothing)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Registra un ajuste de saldo sobre un documento de referencia, por familia.
        app.MapPost("/api/cobranza/ajuste-saldo",
            Function(req As RegistrarBonificacionRequestDTO) As IResult
                Try
                    ' Adjustments reuse RegistrarBonificacionRequestDTO for their body but are
                    ' guarded by the AjusteSaldo permissions.
                    Dim negado = PermisosApi.Denegado("cxcAjusteSaldo", "cxpAjusteSaldo")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "AjusteSaldo"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    ' This route checks the session user inline, while the batch route below uses
                    ' UsuarioNoCoincide. In both cases a mismatch returns 403.
                    If req.UsuarioId <> Sesion.UsuarioActualID Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                    End If
                    Dim docId = CobranzaOperacionesPos.RegistrarAjusteSaldo(
                        fam, req.EntidadId, req.SucursalId, req.UsuarioId,
                        req.DocumentoReferenciaId, req.Importe, req.Concepto)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Ajuste masivo de saldo: un ajuste a varios documentos de una misma
        ' entidad de una sola vez. Devuelve los documentos creados y el total.
        app.MapPost("/api/cobranza/ajuste-saldo/lote",
            Function(req As AjusteSaldoLoteRequestDTO) As IResult
                Try
                    Dim negado = PermisosApi.Denegado("cxcAjusteSaldo", "cxpAjusteSaldo")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "AjusteSaldo"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' A missing Aplicaciones list is treated as empty, so an empty batch reaches
                    ' RegistrarAjusteSaldoLote instead of throwing here. Tuple.Create yields the
                    ' same (Long, Decimal) pairs as the other routes.
                    Dim aplicaciones = If(req.Aplicaciones Is Nothing,
                        New List(Of AplicacionDTO)(),
                        req.Aplicaciones
                    ).Select(Function(a) Tuple.Create(a.DocumentoId, a.Importe)).ToList()
                    ' Returns the ids of the documents created for the batch, which are sent back
                    ' unchanged.
                    Dim ids = CobranzaOperacionesPos.RegistrarAjusteSaldoLote(
                        fam, req.EntidadId, req.SucursalId, req.UsuarioId,
                        aplicaciones, req.Concepto)
                    ' Total is computed here from the request amounts, not read back from the
                    ' created documents. For example, 120.50 and -20 give 100.50, and an empty
                    ' batch gives 0.
                    Return Results.Ok(New AjusteSaldoLoteResponseDTO With {
                        .DocumentoIds = ids,
                        .Total = aplicaciones.Sum(Function(a) a.Item2)
                    })
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Cheque devuelto: registra la devolucion de un cobro/pago con cheque,
        ' con motivo y comision opcional, por familia.
        app.MapPost("/api/cobranza/cheque-devuelto",
            Function(req As RegistrarChequeDevueltoRequestDTO) As IResult
                Try
                    ' Requires one of the returned-cheque permissions before the family is
                    ' resolved, then the family-specific one.
                    Dim negado = PermisosApi.Denegado("cxcChequeDevuelto", "cxpChequeDevuelto")
                    If negado IsNot Nothing Then Return negado
                    Dim fam = ResolverFamilia(req.Familia)
                    Dim negadoFamilia = PermisosApi.Denegado(PermisoDeFamilia(fam, "ChequeDevuelto"))
                    If negadoFamilia IsNot Nothing Then Return negadoFamilia
                    Dim suplantacion = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                    If suplantacion IsNot Nothing Then Return suplantacion
                    ' Works from the money document (the original cheque receipt or payment). The
                    ' commission, its cash session and its repository are forwarded as sent.
                    Dim docId = CobranzaOperacionesPos.RegistrarChequeDevuelto(
                        fam, req.DocumentoDineroId, req.UsuarioId, req.Motivo,
                        req.Comision, req.CajaSesionId, req.RepositorioComisionId)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reporte de cobranza/pagos por entidad, en espejo para CXC/CXP.
        app.MapGet("/api/cobranza/reporte/por-entidad",
            Function(familia As String, desde As Date, hasta As Date, entidadId As Integer?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' Report permission names are mirrored per family rather than built by
                    ' PermisoDeFamilia, because the CxP name is not the CxC name with a different
                    ' prefix.
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcRepPorCliente", "cxpRepPagosPorProveedor"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerCobranzaPorEntidad(fam, desde, hasta, entidadId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reporte consecutivo (folio a folio), en espejo para CXC/CXP.
        app.MapGet("/api/cobranza/reporte/consecutivo",
            Function(familia As String, desde As Date, hasta As Date, entidadId As Integer?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' The consecutive report passes its mirrored report permission together with
                    ' the family's "ChequeDevuelto" permission built by PermisoDeFamilia.
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcRepConsecutivo", "cxpRepConsecutivo"),
                        PermisoDeFamilia(fam, "ChequeDevuelto"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerConsecutivoCobranza(fam, desde, hasta, entidadId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reporte de movimientos de la familia en el rango.
        app.MapGet("/api/cobranza/reporte/movimientos",
            Function(familia As String, desde As Date, hasta As Date, entidadId As Integer?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' desde and hasta are required query values, while entidadId is optional and
                    ' passed as Nothing when absent.
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcRepMovimientos", "cxpRepMovimientos"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerMovimientosCobranza(fam, desde, hasta, entidadId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Reporte de anticipos aplicados, en espejo para CXC/CXP.
        app.MapGet("/api/cobranza/reporte/anticipos",
            Function(familia As String, desde As Date, hasta As Date, entidadId As Integer?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcRepAnticipos", "cxpRepAnticipos"))
                    If negado IsNot Nothing Then Return negado
                    ' Uses the family's anticipo-report permission, for example "cxpRepAnticipos"
                    ' for suppliers.
                    Return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerAplicacionAnticipos(fam, desde, hasta, entidadId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Detalle de la aplicacion de un anticipo; no recibe familia.
        app.MapGet("/api/cobranza/anticipo/{anticipoId}/detalle",
            Function(anticipoId As Long) As IResult
                ' There is no family on this route, so the four report and operation permission
                ' names of both families are passed together. This check sits outside any Try, so
                ' an exception from the report call is not converted into a 400 here.
                Dim negado = PermisosApi.Denegado(
                    "cxcRepAnticipos", "cxpRepAnticipos", "cxcAnticipo", "cxpAnticipo")
                If negado IsNot Nothing Then Return negado

                Return Results.Ok(DataTableJson.AJson(ReportesCobranzaPos.ObtenerDetalleAplicacionAnticipo(anticipoId)))
            End Function)

        ' Ledger de cobranza (estado de cuenta) de una entidad en un rango opcional.
        app.MapGet("/api/cobranza/ledger",
            Function(familia As String, entidadId As Integer, desde As Date?, hasta As Date?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    ' The ledger range is optional on both ends, and Nothing dates are forwarded
                    ' to ObtenerLedger.
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcEstadoCuenta", "cxpEstadoCuenta"))
                    If negado IsNot Nothing Then Return negado
                    Return Results.Ok(DataTableJson.AJson(LedgerCobranzaPos.ObtenerLedger(fam, entidadId, desde, hasta)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Estado de cuenta en arbol, con filtros de saldo, periodo, montos y
        ' busqueda libre. Permiso de lectura de la cuenta, en espejo.
        app.MapGet("/api/cobranza/estado-cuenta",
            Function(familia As String, entidadId As Integer, soloConSaldo As Boolean?,
                desde As Date?, hasta As Date?,
                montoDesde As Decimal?, montoHasta As Decimal?,
                texto As String) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcEstadoCuenta", "cxpEstadoCuenta"))
                    If negado IsNot Nothing Then Return negado
                    ' soloConSaldo defaults to False when it is absent. The date, amount and text
                    ' filters are forwarded as nullable values or Nothing.
                    Return Results.Ok(DataTableJson.AJson(
                        EstadoCuentaArbolPos.Obtener(fam, entidadId, soloConSaldo.GetValueOrDefault(False),
                            desde, hasta, montoDesde, montoHasta, texto)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Abonos de la familia, filtrados por entidad, periodo y caja, para el
        ' usuario en sesion (Sesion.UsuarioActualID).
        app.MapGet("/api/cobranza/abonos",
            Function(familia As String, entidadId As Integer?, desde As Date?, hasta As Date?, cajaId As Integer?) As IResult
                Try
                    Dim fam = ResolverFamilia(familia)
                    Dim negado = PermisosApi.Denegado(If(fam = FamiliaCobranza.Cliente, "cxcCobranza", "cxpPago"))
                    If negado IsNot Nothing Then Return negado
                    ' The user filter comes from Sesion.UsuarioActualID, not from the request, so
                    ' callers only list abonos for the session user.
                    Return Results.Ok(DataTableJson.AJson(LedgerCobranzaPos.ObtenerAbonos(fam, entidadId, desde, hasta, Sesion.UsuarioActualID, cajaId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Auditoria del dinero: verifica el ledger de una familia.
        app.MapGet("/api/cobranza/ledger/verificar",
            Function(familia As String) As IResult
                ' The audit permission is checked before the Try. The family is resolved inside
                ' it, so an unknown family still becomes a 400.
                Dim negado = PermisosApi.Denegado("tesAuditoriaDinero")
                If negado IsNot Nothing Then Return negado

                Try
                    Return Results.Ok(DataTableJson.AJson(LedgerCobranzaPos.Verificar(ResolverFamilia(familia))))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Correctivo: reconstruye el estado de cuenta de toda una familia.
        app.MapPost("/api/cobranza/ledger/reconstruir",
            Function(familia As String) As IResult
                Dim negado = PermisosApi.Denegado("tesAuditoriaDinero")
                If negado IsNot Nothing Then Return negado

                Try
                    ' The number returned by the full rebuild is sent back in Valor.
                    Dim filas = LedgerCobranzaPos.ReconstruirTodo(ResolverFamilia(familia))
                    Return Results.Ok(New DecimalResponseDTO With {.Valor = filas})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Correctivo: reconstruye el estado de cuenta de UNA entidad
        ' (cliente/proveedor).
        app.MapPost("/api/cobranza/ledger/reconstruir-uno",
            Function(familia As String, entidadId As Integer?) As IResult
                ' familia and entidadId are simple types on a POST without route segments, so they
                ' are bound from the query string.
                Dim negado = PermisosApi.Denegado("tesAuditoriaDinero")
                If negado IsNot Nothing Then Return negado

                ' entidadId is nullable so that a missing value reaches this explicit 400 with a
                ' message, instead of failing at binding.
                If Not entidadId.HasValue Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta entidadId."})
                End If

                Try
                    ' Rebuilds a single entity's statement. Success is reported with a fixed
                    ' message, since Reconstruir returns nothing used here.
                    LedgerCobranzaPos.Reconstruir(ResolverFamilia(familia), entidadId.Value)
                    Return Results.Ok(New ResultadoSimpleDTO With {
                        .Exito = True,
                        .Mensaje = "Estado de cuenta reconstruido."
                    })
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

    ''' <summary>Permiso especifico de la operacion por familia contable
    ''' (p.ej. cxcAjusteSaldo / cxpAjusteSaldo).</summary>
    Private Function PermisoDeFamilia(familia As FamiliaCobranza, operacion As String) As String
        ' Any family other than Cliente gets the "cxp" prefix. For example, (Proveedor,
        ' "AjusteSaldo") gives "cxpAjusteSaldo", and (Cliente, "Anticipo") gives "cxcAnticipo".
        Return If(familia = FamiliaCobranza.Cliente, "cxc", "cxp") & operacion
    End Function

    ''' <summary>Resuelve la familia de cobranza que viaja en cada request;
    ''' ante un valor no reconocido lanza una excepcion.</summary>
    Private Function ResolverFamilia(familia As String) As FamiliaCobranza
        ' Nothing is treated as an empty string, and the value is trimmed and upper-cased with
        ' invariant culture. So " cxc " and "Cliente" both match, while an empty value falls to
        ' Case Else.
        Select Case (If(familia, "")).Trim().ToUpperInvariant()
            Case "CLIENTE", "CXC"
                Return FamiliaCobranza.Cliente
            Case "PROVEEDOR", "CXP"
                Return FamiliaCobranza.Proveedor
            Case Else
                ' Callers resolve the family inside their Try blocks, so this exception usually
                ' reaches the client as a 400 with this text. The original value is quoted in the
                ' message, and a Nothing value shows as empty quotes.
                Throw New ArgumentException("Familia de cobranza no reconocida: '" & familia & "'. Usa CLIENTE o PROVEEDOR.")
        End Select
    End Function

End Module
End Namespace
