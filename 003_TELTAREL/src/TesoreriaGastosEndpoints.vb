' Registers the HTTP routes on one WebApplication for several areas: treasury movements, money
' audits, repository books and catalogs, money shipments, expenses with their concept families,
' and accounting reports. Most handlers take the same path. PermisosApi either returns a ready
' denial result or Nothing. Write operations then compare the body's UsuarioId with
' Sesion.UsuarioActualID. The work itself is handed to a module such as TesoreriaPos, GastosPos or
' ContabilidadPos inside a Try that turns exceptions into a 400 carrying the exception message.
' DataTable results are serialized through DataTableJson.AJson. VeTodosLosLibros and SinSaldoAjeno
' decide which repository books the session user may read and blank out the balances of the
' others.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
''' <summary>
''' Contains only route registrations and two private visibility helpers. It keeps no state of its
''' own and reads the current user, branch and permissions from Sesion when a registered handler
''' runs.
''' </summary>
Public Module TesoreriaGastosEndpoints

    ''' <summary>
    ''' Maps every endpoint of the module in order. Nothing here runs per request: only the lambdas
    ''' are registered, and they execute later against whatever Sesion holds at that moment. Under
    ''' minimal API binding, a route token such as {repositorioId} binds to the lambda parameter of
    ''' the same name. Other simple parameters come from the query string, DTO parameters from the
    ''' JSON body, and HttpRequest is supplied by the framework.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' =====================================================================
        ' Tesoreria - traspaso entre cajas de la misma sucursal
        ' =====================================================================
        app.MapPost("/api/tesoreria/traspaso", Function(req As RegistrarTraspasoRequestDTO) As IResult
                                                   ' Denegado yields Nothing when the session may
                                                   ' proceed. Any other value is a complete denial
                                                   ' response, returned untouched in the Else branch so
                                                   ' the status and body it chose reach the client.
                                                   Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                   If dn Is Nothing Then

                                                       ' A zero session id means nobody is logged in. The
                                                       ' body's UsuarioId must also equal the session user,
                                                       ' so an operation cannot be recorded under another
                                                       ' user's name. This group answers with a 403 JSON
                                                       ' error, whereas the gastos and mi-repositorio
                                                       ' routes answer 400 for the same condition.
                                                       If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                           Return Results.Json(New ErrorResponseDTO() With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                                                       End If

                                                       Try

                                                           ' RegistrarTraspaso receives both repository ids,
                                                           ' the amount, concept, user, reference document and
                                                           ' Ficha exactly as sent. It returns a Long document
                                                           ' id that is echoed back to the client in
                                                           ' DocumentoIdResponseDTO.
                                                           Dim docId As Long = TesoreriaPos.RegistrarTraspaso(req.OrigenId, req.DestinoId, req.Importe, req.Concepto, req.UsuarioId, req.DocumentoReferenciaId, req.Ficha)
                                                           Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = docId})
                                                       Catch ex As Exception
                                                           ' Every exception from the registration becomes a
                                                           ' 400 whose Mensaje is the exception text, so the
                                                           ' client shows whatever message TesoreriaPos raised.
                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                       End Try
                                                   Else
                                                       Return dn
                                                   End If
                                               End Function)

        ' =====================================================================
        ' Tesoreria - deposito a banco o retiro a chica de la misma sucursal
        ' (movimiento de un solo repositorio: ingreso o egreso).
        ' =====================================================================
        app.MapPost("/api/tesoreria/deposito-retiro", Function(req As RegistrarDepositoRetiroRequestDTO) As IResult
                                                          ' Deposits and withdrawals are gated by the same
                                                          ' tesMovimientos name as transfers.
                                                          Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                          If dn Is Nothing Then

                                                              ' Uses the same ownership rule as the transfer
                                                              ' route, also answered with 403 and the same
                                                              ' message.
                                                              If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                  Return Results.Json(New ErrorResponseDTO() With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                                                              End If

                                                              Try

                                                                  ' TipoMovimiento and CuentaContableContraparteId are
                                                                  ' forwarded unchanged, and TesoreriaPos decides what
                                                                  ' they mean. The returned Long id is wrapped exactly
                                                                  ' like a transfer's.
                                                                  Dim docId As Long = TesoreriaPos.RegistrarDepositoRetiro(req.RepositorioId, req.TipoMovimiento, req.Importe, req.CuentaContableContraparteId, req.Concepto, req.UsuarioId, req.Ficha)
                                                                  Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = docId})
                                                              Catch ex As Exception
                                                                  ' Any exception thrown while registering, including
                                                                  ' ones caused by the values passed above, ends in
                                                                  ' this 400 with its message.
                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                              End Try
                                                          Else
                                                              Return dn
                                                          End If
                                                      End Function)

        ' =====================================================================
        ' Tesoreria - cancelar movimiento manual (documento no referenciado)
        ' =====================================================================
        app.MapPost("/api/tesoreria/movimientos/cancelar", Function(req As CancelarMovimientoTesoreriaRequestDTO) As IResult
                                                               ' Cancelling a manual movement uses the same
                                                               ' tesMovimientos gate as creating one.
                                                               Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                               If dn Is Nothing Then
                                                                   ' req is tested first and OrElse short-circuits. A
                                                                   ' missing body therefore yields the 403 rather than
                                                                   ' a NullReferenceException when UsuarioId is read.
                                                                   If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                       Return Results.Json(New ErrorResponseDTO() With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                                                                   End If
                                                                   Try
                                                                       ' CancelarMovimientoManual returns a text message
                                                                       ' rather than a new id. The response therefore
                                                                       ' reuses the incoming MovimientoId as DocumentoId
                                                                       ' and attaches that message for the client to
                                                                       ' display.
                                                                       Dim mensaje As String = TesoreriaPos.CancelarMovimientoManual(
                                                                       req.MovimientoId, req.UsuarioId, req.Motivo, req.Ficha)
                                                                       Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = req.MovimientoId, .Mensaje = mensaje})
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                   End Try
                                                               Else

                                                                   Return dn

                                                               End If
                                                           End Function)

        ' =====================================================================
        ' Tesoreria - igualar el saldo de un repositorio
        ' =====================================================================
        app.MapPost("/api/tesoreria/auditoria/saldos/{repositorioId}/igualar", Function(repositorioId As Integer, req As AuditoriaDineroPos.IgualarSaldoRequestDTO) As IResult
                                                                                   ' Balance equalization is checked against
                                                                                   ' tesAuditoriaDinero rather than tesMovimientos, the
                                                                                   ' same name used by the audit reads below.
                                                                                   Dim dn As IResult = PermisosApi.Denegado("tesAuditoriaDinero")
                                                                                   If dn Is Nothing Then

                                                                                       ' Uses the same ownership rule as the movement
                                                                                       ' routes, but answers 400 with a different message.
                                                                                       ' The null test on req comes first so the
                                                                                       ' short-circuit protects the UsuarioId read.
                                                                                       If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                                                       End If

                                                                                       ' The Catch filter handles only ArgumentException,
                                                                                       ' InvalidOperationException and
                                                                                       ' UnauthorizedAccessException, turning them into a
                                                                                       ' 400. Any other exception is not caught here and
                                                                                       ' leaves the handler for the ASP.NET Core pipeline
                                                                                       ' to handle. The When clause is evaluated before the
                                                                                       ' stack unwinds.
                                                                                       Try
                                                                                           ' IgualarSaldo receives the route id and the whole
                                                                                           ' request object, and its return value is serialized
                                                                                           ' directly without AJson.
                                                                                           Return Results.Ok(AuditoriaDineroPos.IgualarSaldo(repositorioId, req))
                                                                                       Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                                                                                                   TypeOf ex Is InvalidOperationException OrElse
                                                                                                                   TypeOf ex Is UnauthorizedAccessException
                                                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                                       End Try
                                                                                   Else
                                                                                       Return dn
                                                                                   End If
                                                                               End Function)

        ' =====================================================================
        ' Tesoreria - auditoria de saldos
        ' =====================================================================
        app.MapGet("/api/tesoreria/auditoria/saldos", Function() As IResult

                                                          ' Read-only audit listing, behind the same
                                                          ' tesAuditoriaDinero gate as the equalization.
                                                          Dim dn As IResult = PermisosApi.Denegado("tesAuditoriaDinero")
                                                          If dn Is Nothing Then
                                                              Try
                                                                  ' VerificarSaldosTesoreria produces a DataTable that
                                                                  ' AJson converts for the response. Any failure while
                                                                  ' building it becomes a 400 with its message.
                                                                  Return Results.Ok(DataTableJson.AJson(AuditoriaDineroPos.VerificarSaldosTesoreria()))
                                                              Catch ex As Exception
                                                                  Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                              End Try
                                                          Else
                                                              Return dn
                                                          End If
                                                      End Function)

        ' desde and hasta are non-nullable Date parameters, so minimal API treats them as required
        ' query values. A missing or unparsable one rejects the request before the handler body
        ' runs. tabla is forwarded exactly as received.
        app.MapGet("/api/tesoreria/auditoria/sospechosas", Function(desde As Date, hasta As Date, tabla As String) As IResult
                                                               Dim dn As IResult = PermisosApi.Denegado("tesAuditoriaDinero")
                                                               If dn Is Nothing Then
                                                                   Try
                                                                       ' The handler does not inspect tabla itself; the
                                                                       ' date window and table name go to
                                                                       ' ObtenerEscriturasSospechosas unchanged.
                                                                       Return Results.Ok(DataTableJson.AJson(AuditoriaDineroPos.ObtenerEscriturasSospechosas(desde, hasta, tabla)))
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                   End Try
                                                               Else
                                                                   Return dn
                                                               End If
                                                           End Function)

        ' registroId is bound as a string, so keys of any shape are accepted here and handed on,
        ' together with tabla, to ObtenerEvidencia.
        app.MapGet("/api/tesoreria/auditoria/evidencia", Function(tabla As String, registroId As String) As IResult
                                                             Dim dn As IResult = PermisosApi.Denegado("tesAuditoriaDinero")
                                                             If dn Is Nothing Then
                                                                 Try
                                                                     Return Results.Ok(DataTableJson.AJson(AuditoriaDineroPos.ObtenerEvidencia(tabla, registroId)))
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                 End Try
                                                             Else
                                                                 Return dn
                                                             End If
                                                         End Function)

        ' Inicio (fecha primer movimiento): nada mas fija el limite floor
        ' del date picker del frontend.
        app.MapGet("/api/tesoreria/auditoria/inicio", Function() As IResult
                                                          ' This route has no Try, so an exception from
                                                          ' ObtenerInicioAuditoria escapes to the pipeline
                                                          ' instead of becoming a 400 like the neighbouring
                                                          ' routes.
                                                          Dim dn As IResult = PermisosApi.Denegado("tesAuditoriaDinero")
                                                          If dn Is Nothing Then
                                                              ' The date is wrapped in an object so the frontend
                                                              ' reads a Fecha property rather than a bare JSON
                                                              ' value.
                                                              Return Results.Ok(New FechaOpcionalResponseDTO() With {
                                                                  .Fecha = AuditoriaDineroPos.ObtenerInicioAuditoria()})
                                                          Else
                                                              Return dn
                                                          End If
                                                      End Function)

        ' =====================================================================
        ' Tesoreria - saldo actual de un repositorio / caja
        ' =====================================================================
        app.MapGet("/api/tesoreria/{repositorioId}/saldo", Function(repositorioId As Integer) As IResult
                                                               ' Visibility rule shared by the saldo, estado-cuenta
                                                               ' and libro routes. A user holding any of the broad
                                                               ' treasury permissions sees every book; otherwise
                                                               ' PuedeVerLibro must grant this repository to the
                                                               ' session user. AndAlso skips PuedeVerLibro when the
                                                               ' broad check already passes. When both checks fail,
                                                               ' Denegado is called only to build the denial
                                                               ' response.
                                                               If Not VeTodosLosLibros() AndAlso Not TesoreriaPos.PuedeVerLibro(repositorioId, Sesion.UsuarioActualID) Then Return PermisosApi.Denegado("tesMovimientos")
                                                               Try
                                                                   ' ObtenerSaldo's decimal travels in
                                                                   ' DecimalResponseDTO.Valor. A lookup failure becomes
                                                                   ' a 400.
                                                                   Return Results.Ok(New DecimalResponseDTO() With {.Valor = TesoreriaPos.ObtenerSaldo(repositorioId)})
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)


        ' =====================================================================
        ' Tesoreria - mi repositorio: la caja/banco que esta bajo la
        ' responsabilidad del usuario logueado en su sucursal principal.
        ' =====================================================================
        app.MapGet("/api/tesoreria/mi-repositorio", Function() As IResult
                                                        ' Denegado is given four names here: cash movement,
                                                        ' cash query, cobranza and pago. This route is
                                                        ' therefore not tied to the treasury permissions
                                                        ' used elsewhere.
                                                        Dim dn As IResult = PermisosApi.Denegado("posCajaMovimiento", "posCajaMovimientosConsulta", "cxcCobranza", "cxpPago")
                                                        If dn Is Nothing Then
                                                            ' The repository is resolved from the session's
                                                            ' principal branch and user, never from ids sent by
                                                            ' the client. The result is returned as is,
                                                            ' including when it reports that none exists.
                                                            Return Results.Ok(RepositorioPropioPos.Obtener(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID))
                                                        Else
                                                            Return dn
                                                        End If
                                                    End Function)

        app.MapGet("/api/tesoreria/mi-repositorio/movimientos", Function(desde As Date, hasta As Date) As IResult
                                                                    Dim dn As IResult = PermisosApi.Denegado("posCajaMovimiento", "posCajaMovimientosConsulta", "cxcCobranza", "cxpPago")
                                                                    If dn Is Nothing Then
                                                                        ' The repository is resolved again per request
                                                                        ' instead of taking an id from the query. The
                                                                        ' movements listed are therefore always those of the
                                                                        ' repository tied to the session user.
                                                                        Dim rep As RepositorioPropioDTO = RepositorioPropioPos.Obtener(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
                                                                        ' With no assigned repository, the answer is an
                                                                        ' empty DataTable passed through AJson, giving the
                                                                        ' client an empty result instead of an error.
                                                                        If Not rep.Existe Then Return Results.Ok(DataTableJson.AJson(New DataTable()))
                                                                        ' ObtenerMovimientos uses the resolved Id together
                                                                        ' with the query window.
                                                                        Return Results.Ok(DataTableJson.AJson(RepositorioPropioPos.ObtenerMovimientos(rep.Id, desde, hasta)))
                                                                    Else
                                                                        Return dn
                                                                    End If
                                                                End Function)

        app.MapPost("/api/tesoreria/mi-repositorio/movimiento", Function(req As MovimientoRepositorioPropioDTO) As IResult
                                                                    ' Only posCajaMovimiento is passed here, a narrower
                                                                    ' set than the four names given on the reading
                                                                    ' routes.
                                                                    Dim dn As IResult = PermisosApi.Denegado("posCajaMovimiento")
                                                                    If dn Is Nothing Then
                                                                        ' A null body or a user mismatch yields 400 here,
                                                                        ' unlike the 403 of the treasury movement routes.
                                                                        If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                                                                        End If

                                                                        Try
                                                                            ' Registrar receives the whole DTO together with the
                                                                            ' branch and user taken from Sesion, and returns the
                                                                            ' new Long document id.
                                                                            Dim docId As Long = RepositorioPropioPos.Registrar(req, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
                                                                            Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = docId})
                                                                        Catch ex As Exception
                                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                        End Try
                                                                    Else
                                                                        Return dn
                                                                    End If
                                                                End Function)


        ' =====================================================================
        ' Tesoreria - Caja general de la sucursal.
        ' =====================================================================
        app.MapGet("/api/tesoreria/caja-general/{sucursalId}", Function(sucursalId As Integer) As IResult
                                                                   ' No Denegado call precedes this lookup.
                                                                   ' ObtenerCajaGeneral receives the branch id straight
                                                                   ' from the route, and errors become a 400.
                                                                   Try
                                                                       Return Results.Ok(TesoreriaPos.ObtenerCajaGeneral(sucursalId))
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                   End Try
                                                               End Function)

        ' =====================================================================
        ' Tesoreria - Estado de cuenta de un repositorio
        ' =====================================================================
        app.MapGet("/api/tesoreria/{repositorioId}/estado-cuenta", Function(repositorioId As Integer, desde As Date, hasta As Date) As IResult
                                                                       ' Applies the same book-visibility test as the saldo
                                                                       ' route before the statement is built.
                                                                       If Not VeTodosLosLibros() AndAlso Not TesoreriaPos.PuedeVerLibro(repositorioId, Sesion.UsuarioActualID) Then Return PermisosApi.Denegado("tesMovimientos")
                                                                       Try
                                                                           ' ObtenerEstadoCuenta returns a DataTable for the
                                                                           ' repository and the required date window.
                                                                           Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerEstadoCuenta(repositorioId, desde, hasta)))
                                                                       Catch ex As Exception
                                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                       End Try
                                                                   End Function)

        ' Tesoreria - Libro: flujo de caja y gastos de un repositorio.
        ' Query opcional caja=/usuario= filtra por caja o responsable
        ' conservando el renglon SALDO_ANTERIOR.
        app.MapGet("/api/tesoreria/{repositorioId}/libro",
               Function(repositorioId As Integer, desde As Date, hasta As Date, req As HttpRequest) As IResult
                   ' Puede verlo quien ve todos los libros o quien tiene acceso
                   ' a este libro.
                   If Not VeTodosLosLibros() AndAlso Not TesoreriaPos.PuedeVerLibro(repositorioId, Sesion.UsuarioActualID) Then Return PermisosApi.Denegado("tesMovimientos")

                   Try
                       ' The full book for the window is fetched first. The caja and usuario
                       ' filters are then applied in memory to the returned DataTable.
                       Dim dt As DataTable = TesoreriaPos.ObtenerLibroRepositorio(repositorioId, desde, hasta)

                       ' A missing query key gives an empty StringValues whose ToString is an
                       ' empty string, so absent and blank filters behave the same. Trim removes
                       ' stray spaces before comparing.
                       Dim caja As String = req.Query("caja").ToString().Trim()
                       Dim usuario As String = req.Query("usuario").ToString().Trim()
                       ' No row is touched unless at least one of the two filters has a value.
                       If caja <> "" OrElse usuario <> "" Then
                           ' The loop walks from the last row down to zero because RemoveAt shifts
                           ' the later rows up, and a forward loop would skip the row after each
                           ' removal. Example with rows SALDO_ANTERIOR, caja A, caja B and caja=A:
                           ' index 2 (B) is removed, index 1 (A) stays, and index 0 is kept as the
                           ' opening row.
                           For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                               Dim row As DataRow = dt.Rows(i)
                               ' El renglon de apertura se conserva siempre.
                               If Convert.ToString(row("tipo_movimiento")) = "SALDO_ANTERIOR" Then Continue For

                               ' A row survives only if it matches every filter that is set, using
                               ' trimmed, case-insensitive equality on the caja and usuario
                               ' columns. Convert.ToString turns a DBNull cell into an empty
                               ' string, so rows without a caja are dropped whenever caja is
                               ' given. Example: caja="Caja 1" keeps a row holding " CAJA 1 " and
                               ' removes one holding "Caja 2".
                               If (caja <> "" AndAlso Not String.Equals(Convert.ToString(row("caja")).Trim(), caja, StringComparison.OrdinalIgnoreCase)) OrElse
                                  (usuario <> "" AndAlso Not String.Equals(Convert.ToString(row("usuario")).Trim(), usuario, StringComparison.OrdinalIgnoreCase)) Then dt.Rows.RemoveAt(i)
                           Next
                       End If

                       ' Serializes the filtered table, which still contains the opening row
                       ' whenever the book returned one.
                       Return Results.Ok(DataTableJson.AJson(dt))
                   Catch ex As Exception
                       Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                   End Try
               End Function)

        ' Tesoreria - libros que el usuario logueado puede ver (pickers del libro
        ' de flujo de caja): quien ve todos los libros los recibe todos; los
        ' demas, solo los libros a los que tienen acceso.
        app.MapGet("/api/tesoreria/libros-que-veo",
               Function() As IResult
                   ' No Denegado call here. What the user receives depends only on LibrosQueVe
                   ' given the session user and the VeTodosLosLibros flag.
                   Return Results.Ok(DataTableJson.AJson(TesoreriaPos.LibrosQueVe(Sesion.UsuarioActualID, VeTodosLosLibros())))
               End Function)

        ' Tesoreria - conciliar movimiento bancario contra el extracto
        app.MapPost("/api/tesoreria/movimiento/{movimientoId}/conciliar", Function(movimientoId As Long) As IResult
                                                                              ' Reconciliation has its own gate, tesConciliacion,
                                                                              ' which VeTodosLosLibros also counts as seeing all
                                                                              ' books.
                                                                              Dim dn As IResult = PermisosApi.Denegado("tesConciliacion")
                                                                              If dn Is Nothing Then
                                                                                  Try
                                                                                      ' ConciliarMovimiento returns nothing. Success is an
                                                                                      ' empty 200, and any failure is a 400 with the
                                                                                      ' message.
                                                                                      TesoreriaPos.ConciliarMovimiento(movimientoId)
                                                                                      Return Results.Ok()
                                                                                  Catch ex As Exception
                                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                                  End Try
                                                                              Else
                                                                                  Return dn
                                                                              End If
                                                                          End Function)

        ' =====================================================================
        ' Gastos - Catalogo maestro y de uso rapido
        ' =====================================================================
        app.MapPost("/api/gastos",
               Function(req As RegistrarGastoRequestDTO) As IResult
                   ' Registering an expense is gated by gtoAlta.
                   Dim dn As IResult = PermisosApi.Denegado("gtoAlta")
                   If dn Is Nothing Then
                       ' A null body is checked first and short-circuits. The mismatch answer is
                       ' 400, matching the other gastos routes.
                       If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                       End If

                       Try
                           ' All ten values are forwarded as sent, including SucursalId from the
                           ' body. This differs from mi-repositorio, which takes the branch from
                           ' the session. The returned Long is the new document id.
                           Dim docId As Long = GastosPos.RegistrarGasto(req.ConceptoGastoId, req.RepositorioFinancieroId, req.SucursalId, req.UsuarioId, req.Importe, req.Beneficiario, req.Concepto, req.ProyectoId, req.FichaProyecto, req.Ampliacion)
                           Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = docId})
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   Else
                       Return dn
                   End If
               End Function)

        app.MapPost("/api/gastos/cancelar",
                    Function(req As CancelarGastoRequestDTO) As IResult
                        ' Cancellation has its own gate, gtoCancelar, separate from gtoAlta.
                        Dim dn As IResult = PermisosApi.Denegado("gtoCancelar")
                        If dn Is Nothing Then

                            If req Is Nothing OrElse Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
                            End If

                            Try

                                ' CancelarGasto receives the document, user and reason, and
                                ' returns a Long that is sent back as DocumentoId.
                                Dim docId As Long = GastosPos.CancelarGasto(req.DocumentoId, req.UsuarioId, req.Motivo)
                                ' DondeQuedoElDinero runs after CancelarGasto with the original
                                ' DocumentoId, so it reads the data as the cancellation left it.
                                ' Its text becomes the response message.
                                Return Results.Ok(New DocumentoIdResponseDTO() With {.DocumentoId = docId, .Mensaje = TesoreriaPos.DondeQuedoElDinero(req.DocumentoId)})
                            Catch ex As Exception
                                Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                            End Try
                        Else
                            Return dn
                        End If

                    End Function)

        app.MapGet("/api/gastos/cuentas-para-combo",
               Function() As IResult
                   ' The catalog reads for the expense screens run without Denegado and without
                   ' Try, so an exception from these lookups is left to the pipeline.
                   Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerCuentasGastoParaCombo()))
               End Function)

        app.MapGet("/api/gastos/conceptos",
               Function() As IResult
                   ' Full concept list, converted through AJson in the same way as the combo list
                   ' above.
                   Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerConceptosGasto()))
               End Function)

        app.MapGet("/api/gastos/concepto/{id}",
                   Function(id As Integer) As IResult
                       ' id comes from the route and is handed to ObtenerConceptoGastoDetalle. The
                       ' detail is returned as a converted DataTable.
                       Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerConceptoGastoDetalle(id)))
                   End Function)

        ' Alta y edicion del concepto. Sin permiso gtoConceptos, desde la caja
        ' solo se da de alta un concepto nuevo: sin editar lo existente, sin la
        ' cuenta contable ni los candados (esos son del catalogo maestro).
        app.MapPost("/api/gastos/concepto/guardar",
                    Function(req As GuardarConceptoGastoRequestDTO) As IResult
                        ' The null check comes first because both branches below read fields of
                        ' req.
                        If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sin datos."})

                        ' A user holding gtoConceptos skips this whole block and may send any
                        ' field, including an existing Id.
                        If Not Sesion.TienePermiso("gtoConceptos") Then
                            ' DenegadoSalvoCaja receives 0, the CajaSesionId from the body, the
                            ' text GASTOS, and posCajaMovimiento twice. A non-null result is
                            ' returned as the response before the field checks.
                            Dim dn = PermisosApi.DenegadoSalvoCaja(0, req.CajaSesionId, "GASTOS", "posCajaMovimiento", "posCajaMovimiento")
                            If dn IsNot Nothing Then Return dn
                            ' Any sign of editing, or of a catalog-only field, is refused with
                            ' 403: a nonzero Id, RequiereAutorizacion, any
                            ' MontoMaximoSinAutorizacion or CuentaContableId value, or a positive
                            ' NomConceptoId. Example: Id=0 with CuentaContableId=12 is refused.
                            ' Id=0 with NomConceptoId=0 and the other guarded fields empty passes,
                            ' because a zero NomConceptoId counts as none.
                            If req.Id <> 0 OrElse req.RequiereAutorizacion OrElse
                               req.MontoMaximoSinAutorizacion.HasValue OrElse req.CuentaContableId.HasValue OrElse
                               (req.NomConceptoId.HasValue AndAlso req.NomConceptoId.Value > 0) Then
                                Return Results.Json(New ErrorResponseDTO() With {.Mensaje = "Desde la caja solo se da de alta un concepto nuevo; editarlo, su cuenta y sus candados son del catalogo de conceptos de gasto."}, statusCode:=403)
                            End If
                        End If

                        Try
                            ' GuardarConceptoGasto receives every field unchanged and returns the
                            ' Integer id placed in IdResponseDTO.
                            Dim id As Integer = GastosPos.GuardarConceptoGasto(req.Id, req.Codigo, req.Nombre, req.CuentaContableId, req.Activo, req.RequiereAutorizacion, req.MontoMaximoSinAutorizacion, req.NomConceptoId, req.FamiliaId, req.NomModalidad, req.SinEmpleado)
                            Return Results.Ok(New IdResponseDTO With {.Id = id})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' ---------------------------------------------------------------------
        ' Familias de concepto y su cuenta default.
        ' ---------------------------------------------------------------------
        app.MapGet("/api/gastos/familia/{id}/cuenta",
                   Function(id As Integer) As IResult
                       ' Reading a family's default account requires gtoConceptos.
                       Dim dnf = PermisosApi.Denegado("gtoConceptos")
                       If dnf IsNot Nothing Then Return dnf
                       ' The answer is an anonymous object whose single property, valor, holds the
                       ' account returned by CuentaDeFamilia.
                       Return Results.Ok(New With {.valor = GastosPos.CuentaDeFamilia(id)})
                   End Function)

        app.MapPost("/api/gastos/familia/{id}/cuenta",
                    Function(id As Integer, req As CuentaFamiliaGastoRequestDTO) As IResult
                        ' Applying an account uses the same gtoConceptos gate as reading it.
                        Dim dnf = PermisosApi.Denegado("gtoConceptos")
                        If dnf IsNot Nothing Then Return dnf
                        ' The body is checked after the permission, so a caller without the
                        ' permission gets the denial even with an empty body.
                        If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sin datos."})
                        Try
                            ' AplicarCuentaAFamilia returns an Integer that is sent back as valor.
                            Dim afectados As Integer = GastosPos.AplicarCuentaAFamilia(id, req.CuentaContableId)
                            Return Results.Ok(New With {.valor = afectados})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/gastos/familias",
                   Function(todas As Boolean?) As IResult
                       ' When todas is absent it becomes False through GetValueOrDefault.
                       Return Results.Ok(DataTableJson.AJson(FamiliasGastoPos.ObtenerFamilias(todas.GetValueOrDefault())))
                   End Function)

        app.MapGet("/api/gastos/familia/{id}",
                   Function(id As Integer) As IResult
                       ' The family detail by route id, with no permission call, converted through
                       ' AJson.
                       Return Results.Ok(DataTableJson.AJson(FamiliasGastoPos.ObtenerFamiliaDetalle(id)))
                   End Function)

        app.MapPost("/api/gastos/familia/guardar",
                    Function(req As GuardarFamiliaGastoRequestDTO) As IResult
                        ' Saving a family requires gtoFamilias. The permission check precedes the
                        ' null-body check.
                        Dim dn As IResult = PermisosApi.Denegado("gtoFamilias")
                        If dn IsNot Nothing Then Return dn
                        If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sin datos."})
                        Try
                            ' GuardarFamilia receives every field unchanged and returns the
                            ' Integer id of the saved family.
                            Dim id As Integer = FamiliasGastoPos.GuardarFamilia(req.Id, req.Codigo, req.Nombre, req.CuentaEnUtilidad, req.RequiereEmpleado, req.Activo, req.EmpleadoObligatorio)
                            Return Results.Ok(New IdResponseDTO With {.Id = id})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapPost("/api/gastos/familias/clasificar",
                    Function() As IResult
                        ' Classification passes both gtoFamilias and gtoConceptos to Denegado.
                        Dim dn As IResult = PermisosApi.Denegado("gtoFamilias", "gtoConceptos")
                        If dn IsNot Nothing Then Return dn
                        Try
                            ' ClasificarHuerfanos returns a ResultadoClasificacion. Its
                            ' Clasificados, Desactivados and Resumen are copied into an anonymous
                            ' JSON object.
                            Dim r As FamiliasGastoPos.ResultadoClasificacion = FamiliasGastoPos.ClasificarHuerfanos()
                            Return Results.Ok(New With {.clasificados = r.Clasificados, .desactivados = r.Desactivados, .resumen = r.Resumen})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/gastos/siguiente-codigo",
                   Function(catalogo As String) As IResult
                       Try
                           ' An absent catalogo query value arrives as Nothing, and If substitutes
                           ' conceptos-gasto before SiguienteCodigo runs.
                           Return Results.Ok(New With {.valor = FamiliasGastoPos.SiguienteCodigo(If(catalogo, "conceptos-gasto"))})
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/gastos/conceptos-activos-para-combo",
               Function(paraCaja As Boolean?) As IResult
                   ' When paraCaja is absent it becomes False, then it is passed to
                   ' ObtenerConceptosGastoActivosParaCombo.
                   Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerConceptosGastoActivosParaCombo(paraCaja.GetValueOrDefault())))
               End Function)

        app.MapGet("/api/gastos/conceptos-para-filtro",
               Function() As IResult
                   ' The filter list of concepts, returned without a permission call.
                   Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerConceptosParaFiltro()))
               End Function)

        app.MapGet("/api/gastos/historial",
               Function(conceptoId As Integer?, estatus As String, desde As Date, hasta As Date, proyectoId As Integer?, cajaId As Integer?, sucursalId As Integer?) As IResult
                   ' Every filter except the required date window is nullable and forwarded as
                   ' received. The session user id is passed too, so the history query receives
                   ' who is asking.
                   Return Results.Ok(DataTableJson.AJson(GastosPos.ObtenerHistorialGastos(conceptoId, estatus, desde, hasta, Sesion.UsuarioActualID, proyectoId, cajaId, sucursalId)))
               End Function)

        app.MapGet("/api/gastos/concepto/{conceptoId}/reglas-autorizacion",
               Function(conceptoId As Integer) As IResult
                   ' ObtenerReglasAutorizacionConcepto returns a tuple. Item1 becomes
                   ' RequiereSiempre and Item2 becomes MontoMaximo in the response DTO.
                   Dim reglas = GastosPos.ObtenerReglasAutorizacionConcepto(conceptoId)
                   Return Results.Ok(New ReglasAutorizacionConceptoDTO() With {.RequiereSiempre = reglas.Item1, .MontoMaximo = reglas.Item2})
               End Function)

        ' =====================================================================
        ' Contabilidad - Polizas y reportes estandar
        ' =====================================================================
        Dim permisoPolizas = Function() PermisosApi.Denegado("tesPolizas")
        ' The chart-of-accounts readers pass both posCuentasContables and tesPolizas to Denegado.
        Dim permisoCuentasContables = Function() PermisosApi.Denegado("posCuentasContables", "tesPolizas")

        app.MapGet("/api/contabilidad/polizas", Function(desde As Date, hasta As Date) As IResult
                                                    Dim dn As IResult = permisoPolizas()
                                                    If dn Is Nothing Then
                                                        ' The poliza list has no Try, so a failure in
                                                        ' ObtenerPolizas leaves the handler instead of
                                                        ' becoming a 400.
                                                        Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerPolizas(desde, hasta)))
                                                    Else
                                                        Return dn
                                                    End If
                                                End Function)

        app.MapGet("/api/contabilidad/poliza/{polizaId}/detalle", Function(polizaId As Long) As IResult

                                                                      Dim dn As IResult = permisoPolizas()
                                                                      If dn Is Nothing Then
                                                                          ' polizaId is bound from the route as a Long, and
                                                                          ' the detail rows come back converted.
                                                                          Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerDetallePoliza(polizaId)))
                                                                      Else
                                                                          Return dn
                                                                      End If
                                                                  End Function)

        app.MapGet("/api/contabilidad/balanza", Function(desde As Date, hasta As Date, soloConMovimiento As Boolean?) As IResult
                                                    Dim dn As IResult = permisoPolizas()
                                                    If dn Is Nothing Then
                                                        Try
                                                            ' When soloConMovimiento is absent it becomes True
                                                            ' through GetValueOrDefault(True).
                                                            Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerBalanza(desde, hasta, soloConMovimiento.GetValueOrDefault(True))))
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                        End Try
                                                    Else
                                                        Return dn
                                                    End If
                                                End Function)

        app.MapGet("/api/contabilidad/balanza/cuadre", Function(desde As Date, hasta As Date) As IResult
                                                           Dim dn As IResult = permisoPolizas()
                                                           If dn Is Nothing Then
                                                               Try
                                                                   ' The cuadre result is returned as an object, not
                                                                   ' through AJson.
                                                                   Return Results.Ok(ContabilidadPos.ObtenerCuadreBalanza(desde, hasta))
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                               End Try
                                                           Else
                                                               Return dn
                                                           End If
                                                       End Function)

        app.MapGet("/api/contabilidad/balance-general", Function(fecha As Date?, soloConSaldo As Boolean?) As IResult
                                                            Dim dn As IResult = permisoPolizas()
                                                            If dn Is Nothing Then
                                                                Try
                                                                    ' An absent fecha means today's date, read when the
                                                                    ' request runs. soloConSaldo defaults to True.
                                                                    Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerBalanceGeneral(If(fecha, Date.Today), soloConSaldo.GetValueOrDefault(True))))
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            Else
                                                                Return dn
                                                            End If
                                                        End Function)

        app.MapGet("/api/contabilidad/balance-general/cuadre", Function(fecha As Date?) As IResult
                                                                   Dim dn As IResult = permisoPolizas()
                                                                   If dn Is Nothing Then
                                                                       Try
                                                                           ' Applies the same today default as the
                                                                           ' balance-general route, so the two can be requested
                                                                           ' as a pair without a date.
                                                                           Return Results.Ok(ContabilidadPos.ObtenerCuadreBalance(If(fecha, Date.Today)))
                                                                       Catch ex As Exception
                                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                       End Try
                                                                   Else
                                                                       Return dn
                                                                   End If
                                                               End Function)

        app.MapGet("/api/contabilidad/estado-resultados", Function(desde As Date, hasta As Date, soloConSaldo As Boolean?) As IResult
                                                              Dim dn As IResult = permisoPolizas()
                                                              If dn Is Nothing Then
                                                                  Try
                                                                      ' When soloConSaldo is absent it becomes True. desde
                                                                      ' and hasta are required query dates.
                                                                      Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerEstadoResultados(desde, hasta, soloConSaldo.GetValueOrDefault(True))))
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                  End Try
                                                              Else
                                                                  Return dn
                                                              End If
                                                          End Function)

        app.MapGet("/api/contabilidad/mayor", Function(desde As Date, hasta As Date, cuenta As String) As IResult
                                                  Dim dn As IResult = permisoPolizas()
                                                  If dn Is Nothing Then
                                                      Try
                                                          ' An absent cuenta becomes an empty string before
                                                          ' ObtenerMayor.
                                                          Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerMayor(desde, hasta, If(cuenta, ""))))
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                      End Try
                                                  Else
                                                      Return dn
                                                  End If
                                              End Function)

        app.MapGet("/api/contabilidad/auxiliar", Function(desde As Date, hasta As Date, cuenta As String, limite As Integer?) As IResult
                                                     Dim dn As IResult = permisoPolizas()
                                                     If dn Is Nothing Then
                                                         Try
                                                             ' An absent limite becomes 1000 and an absent cuenta
                                                             ' an empty string before ObtenerAuxiliar.
                                                             Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerAuxiliar(desde, hasta, If(cuenta, ""), limite.GetValueOrDefault(1000))))
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                         End Try
                                                     Else
                                                         Return dn
                                                     End If
                                                 End Function)

        app.MapPost("/api/contabilidad/poliza/manual", Function(req As PolizaManualRequestDTO) As IResult
                                                           ' This route calls Denegado with tesPolizas directly
                                                           ' rather than through permisoPolizas; both pass the
                                                           ' same name.
                                                           Dim dn As IResult = PermisosApi.Denegado("tesPolizas")
                                                           If dn IsNot Nothing Then
                                                               Return dn
                                                           End If

                                                           ' The body is checked only after the permission
                                                           ' check.
                                                           If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Peticion vacia"})

                                                           ' UsuarioNoCoincide is given the body's UsuarioId,
                                                           ' or 0 when that is absent. A non-null result is
                                                           ' returned as the response.
                                                           Dim gateUsr As IResult = PermisosApi.UsuarioNoCoincide(req.UsuarioId.GetValueOrDefault())
                                                           If gateUsr IsNot Nothing Then Return gateUsr

                                                           Try
                                                               ' A new list is handed to CapturarPolizaManual and
                                                               ' stays empty when Lineas is missing, so the module
                                                               ' never receives Nothing for the lines.
                                                               Dim lineas As New List(Of LineaPolizaDTO)
                                                               If req.Lineas IsNot Nothing Then lineas.AddRange(req.Lineas)

                                                               ' An absent Fecha means today. Tipo and Concepto are
                                                               ' forwarded as sent, and the returned Long is the
                                                               ' new poliza id.
                                                               Dim polizaId As Long = ContabilidadPos.CapturarPolizaManual(
                                                                    If(req.Fecha, Date.Today),
                                                                    req.Tipo,
                                                                    req.Concepto,
                                                                    lineas,
                                                                    req.UsuarioId.GetValueOrDefault())
                                                               ' The Long id is converted to Integer with CType
                                                               ' before it is placed in the response.
                                                               Return Results.Ok(New GuardarCatalogoSimpleResponseDTO() With {.Id = CType(polizaId, Integer)})
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        app.MapGet("/api/contabilidad/cuentas-para-combo", Function() As IResult
                                                               Dim dn As IResult = permisoCuentasContables()
                                                               If dn Is Nothing Then
                                                                   ' Account list for combos, behind
                                                                   ' permisoCuentasContables.
                                                                   Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerCuentasContablesParaCombo()))
                                                               Else
                                                                   Return dn
                                                               End If
                                                           End Function)


        app.MapGet("/api/contabilidad/cuentas", Function() As IResult
                                                    Dim dn As IResult = permisoCuentasContables()
                                                    If dn Is Nothing Then
                                                        ' Full chart of accounts, behind the same two
                                                        ' permission names as the combo list.
                                                        Return Results.Ok(DataTableJson.AJson(ContabilidadPos.ObtenerCuentasContables()))
                                                    Else
                                                        Return dn
                                                    End If
                                                End Function)

        app.MapPost("/api/contabilidad/cuenta/guardar", Function(req As GuardarCuentaContableRequestDTO) As IResult
                                                            ' Only posCuentasContables is passed here, while the
                                                            ' listings also pass tesPolizas.
                                                            Dim dn As IResult = PermisosApi.Denegado("posCuentasContables")
                                                            If dn Is Nothing Then
                                                                Try
                                                                    ' GuardarCuentaContable receives the account fields,
                                                                    ' including CodigoAgrupadorSat and ParentId, and
                                                                    ' returns the Integer id.
                                                                    Dim id As Integer = ContabilidadPos.GuardarCuentaContable(
                                                                    req.Id, req.Codigo, req.Nombre, req.Naturaleza, req.TipoCuenta,
                                                                    req.AceptaMovimientos, req.CodigoAgrupadorSat, req.ParentId, req.Activo)
                                                                    Return Results.Ok(New IdResponseDTO() With {.Id = id})
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                End Try
                                                            Else
                                                                Return dn
                                                            End If
                                                        End Function)

        app.MapPost("/api/contabilidad/cuenta/eliminar", Function(req As EliminarCuentaContableRequestDTO) As IResult
                                                             Dim dn As IResult = PermisosApi.Denegado("posCuentasContables")
                                                             If dn Is Nothing Then
                                                                 Try
                                                                     ' EliminarCuentaContable returns nothing. Any
                                                                     ' exception it raises surfaces as a 400 with its
                                                                     ' message.
                                                                     ContabilidadPos.EliminarCuentaContable(req.Id)
                                                                     Return Results.Ok()
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                 End Try
                                                             Else
                                                                 Return dn
                                                             End If

                                                         End Function)


        ' =====================================================================
        ' Tesoreria - Catalogo de repositorios; el saldo de los libros que el
        ' usuario no puede ver va vacio.
        ' =====================================================================
        app.MapGet("/api/tesoreria/repositorios/catalogo", Function() As IResult
                                                               ' SinSaldoAjeno clears saldo_actual on the rows
                                                               ' whose id column is not among the session user's
                                                               ' books. The rows themselves stay in the catalog.
                                                               Return Results.Ok(DataTableJson.AJson(SinSaldoAjeno(TesoreriaPos.ObtenerRepositoriosCatalogo(), "id")))
                                                           End Function)

        ' Detalle de un repositorio: datos generales + acceso.
        app.MapGet("/api/tesoreria/repositorios/{id}/detalle", Function(id As Integer) As IResult
                                                                    ' Single-repository counterpart of SinSaldoAjeno.
                                                                    ' saldo_actual is set to DBNull on every detail row
                                                                    ' when the user lacks broad rights and PuedeVerLibro
                                                                    ' refuses this id. The column test comes first
                                                                    ' because writing a missing column through the
                                                                    ' DataRow indexer throws ArgumentException.
                                                                    Dim dt As DataTable = TesoreriaPos.ObtenerRepositorioDetalle(id)
                                                                    If Not VeTodosLosLibros() AndAlso dt.Columns.Contains("saldo_actual") AndAlso Not TesoreriaPos.PuedeVerLibro(id, Sesion.UsuarioActualID) Then
                                                                        For Each r As DataRow In dt.Rows
                                                                            r("saldo_actual") = DBNull.Value
                                                                        Next
                                                                    End If
                                                                    Return Results.Ok(DataTableJson.AJson(dt))
                                                                End Function)

        ' Crear o editar un repositorio.
        app.MapPost("/api/tesoreria/repositorios/guardar",
                    Function(req As GuardarRepositorioRequestDTO) As IResult
                        ' Creating and editing repositories requires tesRepositorios.
                        Dim dn As IResult = PermisosApi.Denegado("tesRepositorios")
                        If dn IsNot Nothing Then Return dn
                        Try
                            ' GuardarRepositorio receives every field as sent, including the
                            ' delivery targets EntregaARepositorioId and EntregaAProveedorId. The
                            ' Integer it returns is sent back as Id.
                            Dim idGuardado As Integer = TesoreriaPos.GuardarRepositorio(req.Id, req.EmpresaId, req.SucursalId, req.Tipo, req.Codigo, req.Nombre, req.CuentaContableId, req.MonedaId, req.ResponsableUsuarioId, req.Activo, req.EntregaARepositorioId, req.EntregaAProveedorId, req.SoloResponsableSaca)
                            Return Results.Ok(New IdResponseDTO() With {.Id = idGuardado})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' Acceso por repositorio: responsable, quien saca el cambio, autorizados y lectores.
        app.MapPost("/api/tesoreria/repositorios/{id}/acceso",
                    Function(id As Integer, req As AccesoRepositorioRequestDTO) As IResult
                        ' Access changes use the same tesRepositorios gate as saving a repository.
                        Dim dn As IResult = PermisosApi.Denegado("tesRepositorios")
                        If dn IsNot Nothing Then Return dn
                        ' UsuarioNoCoincide is given the body's UsuarioId. A non-null result is
                        ' returned before anything is saved.
                        Dim gate = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                        If gate IsNot Nothing Then Return gate
                        Try
                            ' GuardarAccesoRepositorio stores the responsible user,
                            ' SoloResponsableSaca, Autorizados, Lectores and the two reception
                            ' flags. The detail is then read again, so the client receives the
                            ' state just saved.
                            TesoreriaPos.GuardarAccesoRepositorio(id, req.ResponsableUsuarioId, req.SoloResponsableSaca, req.UsuarioId, req.Autorizados, req.Lectores, req.RecibeConValidacion, req.FaltanteRecepcionANomina)
                            Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRepositorioDetalle(id)))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' =====================================================================
        ' Tesoreria - envios de dinero: por recibir, recepcion y consulta.
        ' =====================================================================
        app.MapGet("/api/tesoreria/por-recibir", Function() As IResult
                                                     ' Only the session user's pending shipments are
                                                     ' requested, and no permission name is checked here.
                                                     Return Results.Ok(RecepcionDineroPos.PorRecibir(Sesion.UsuarioActualID))
                                                 End Function)

        app.MapPost("/api/tesoreria/envios/{id}/recibir",
                    Function(id As Long, req As RecibirEnvioRequestDTO) As IResult
                        ' Receiving a shipment is gated only by UsuarioNoCoincide on the body's
                        ' UsuarioId.
                        Dim gate = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                        If gate IsNot Nothing Then Return gate
                        Try
                            ' Recibir takes the shipment id from the route plus Contado, Motivo
                            ' and the user, and its result is returned directly.
                            Return Results.Ok(RecepcionDineroPos.Recibir(id, req.Contado, req.Motivo, req.UsuarioId))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        app.MapGet("/api/tesoreria/envios",
                   Function(desde As Date?, hasta As Date?, estado As String) As IResult
                       ' Missing dates default to a 30-day window. hasta becomes today, and desde
                       ' becomes hasta minus 30 days. With only hasta given, the window ends on
                       ' that day and starts thirty days earlier.
                       Dim h = If(hasta, Date.Today)
                       Dim d = If(desde, h.AddDays(-30))
                       ' An absent estado becomes an empty string before Consultar.
                       Return Results.Ok(RecepcionDineroPos.Consultar(Sesion.UsuarioActualID, d, h, If(estado, "")))
                   End Function)

        ' Asignar el acreedor (proveedor) de un repositorio.
        app.MapPost("/api/tesoreria/repositorios/{id}/acreedor",
                    Function(id As Integer, proveedorId As Integer?) As IResult
                        ' Assigning an acreedor requires tesRepositorios.
                        Dim dn As IResult = PermisosApi.Denegado("tesRepositorios")
                        If dn IsNot Nothing Then Return dn
                        Try
                            ' proveedorId is a simple nullable parameter, so it is read from the
                            ' query string. When absent it reaches GuardarAcreedorRepositorio as
                            ' 0.
                            TesoreriaPos.GuardarAcreedorRepositorio(id, proveedorId.GetValueOrDefault())
                            Return Results.Ok(New ResultadoSimpleDTO() With {.Exito = True, .Mensaje = "Guardado."})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' Ruta del dinero: arbol repositorio -> cajas -> movimientos/terminales/usuarios.
        app.MapGet("/api/tesoreria/ruta-dinero",
                   Function(sucursalId As Integer?) As IResult
                       ' The money-route tree passes tesMovimientos and tesRepositorios to
                       ' Denegado. sucursalId is forwarded as a nullable, absent value included.
                       Dim dn As IResult = PermisosApi.Denegado("tesMovimientos", "tesRepositorios")
                       If dn IsNot Nothing Then Return dn
                       Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRutaDelDinero(sucursalId)))
                   End Function)

        app.MapGet("/api/tesoreria/ruta-dinero/cajas",
              Function(sucursalId As Integer?) As IResult
                  Dim dn As IResult = PermisosApi.Denegado("tesMovimientos", "tesRepositorios")
                  If dn IsNot Nothing Then Return dn
                  ' Cash-register level of the tree, forwarding the nullable sucursalId unchanged.
                  Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRutaCajas(sucursalId)))
              End Function)

        ' The int constraint means a non-integer cajaId does not match this route at all.
        app.MapGet("/api/tesoreria/ruta-dinero/cajas/{cajaId:int}/movimientos",
              Function(cajaId As Integer) As IResult
                  Dim dn As IResult = PermisosApi.Denegado("tesMovimientos", "tesRepositorios")
                  If dn IsNot Nothing Then Return dn
                  Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRutaCajaMovimientos(cajaId)))
              End Function)

        app.MapGet("/api/tesoreria/ruta-dinero/terminales",
              Function(sucursalId As Integer?) As IResult
                  Dim dn As IResult = PermisosApi.Denegado("tesMovimientos", "tesRepositorios")
                  If dn IsNot Nothing Then Return dn
                  ' Terminal level, forwarding the nullable sucursalId unchanged, as the
                  ' cash-register level does.
                  Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRutaTerminales(sucursalId)))
              End Function)

        app.MapGet("/api/tesoreria/ruta-dinero/usuarios",
              Function(sucursalId As Integer?) As IResult
                  Dim dn As IResult = PermisosApi.Denegado("tesMovimientos", "tesRepositorios")
                  If dn IsNot Nothing Then Return dn
                  ' Unlike the other tree routes, an absent sucursalId is converted to 0 here
                  ' before ObtenerRutaUsuarios.
                  Return Results.Ok(DataTableJson.AJson(TesoreriaPos.ObtenerRutaUsuarios(sucursalId.GetValueOrDefault())))
              End Function)

        ' =====================================================================
        ' Tesoreria - Pronostico corte vs liquidacion
        ' =====================================================================
        app.MapGet("/api/tesoreria/cortes-sin-liquidar", Function() As IResult
                                                             ' The GET reads are gated by tesMovimientos and run
                                                             ' for the session user.
                                                             Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                             If dn IsNot Nothing Then Return dn
                                                             Try
                                                                 ' False asks RecuperarCortesSinLiquidar for the
                                                                 ' listing only. The POST under
                                                                 ' cortes-sin-liquidar/recuperar calls the same
                                                                 ' method with True.
                                                                 Return Results.Ok(TesoreriaPos.RecuperarCortesSinLiquidar(Sesion.UsuarioActualID, False))
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapGet("/api/tesoreria/retiros-sin-destino", Function() As IResult
                                                             Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                             If dn IsNot Nothing Then Return dn
                                                             Try
                                                                 ' False lists the pending withdrawals. The matching
                                                                 ' POST passes True to the same method.
                                                                 Return Results.Ok(TesoreriaPos.RecuperarRetirosSinDestino(Sesion.UsuarioActualID, False))
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapPost("/api/tesoreria/retiros-sin-destino/recuperar", Function() As IResult
                                                                        Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                                        If dn IsNot Nothing Then Return dn
                                                                        Try
                                                                            ' The same method as the GET listing, with the flag
                                                                            ' set to True, scoped to the session user.
                                                                            Return Results.Ok(TesoreriaPos.RecuperarRetirosSinDestino(Sesion.UsuarioActualID, True))
                                                                        Catch ex As Exception
                                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                        End Try
                                                                    End Function)

        app.MapPost("/api/tesoreria/cortes-sin-liquidar/recuperar", Function() As IResult
                                                                        Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                                        If dn IsNot Nothing Then Return dn
                                                                        Try
                                                                            ' Applies the same flag to
                                                                            ' RecuperarCortesSinLiquidar as the GET route, set
                                                                            ' to True for the recovery action.
                                                                            Return Results.Ok(TesoreriaPos.RecuperarCortesSinLiquidar(Sesion.UsuarioActualID, True))
                                                                        Catch ex As Exception
                                                                            Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                                        End Try
                                                                    End Function)

        ' Entrega del efectivo de un repositorio al siguiente nivel.
        app.MapPost("/api/tesoreria/entregar", Function(req As EntregarEfectivoRequestDTO) As IResult
                                                   Dim dn As IResult = PermisosApi.Denegado("tesMovimientos")
                                                   If dn Is Nothing Then
                                                       ' Uses the same 403 ownership check as the transfer
                                                       ' route.
                                                       If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                                                           Return Results.Json(New ErrorResponseDTO() With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                                                       End If
                                                       Try
                                                           ' No destination is passed. EntregarAlSiguiente
                                                           ' receives only the origin repository, the amount,
                                                           ' the user, the concept and the Ficha.
                                                           Dim docId As Long = TesoreriaPos.EntregarAlSiguiente(
                                                           req.RepositorioOrigenId, req.Importe, req.UsuarioId, req.Concepto, req.Ficha)
                                                           ' CInt narrows the Long document id to Integer for
                                                           ' IdResponseDTO, whereas the other movement routes
                                                           ' return DocumentoIdResponseDTO with the Long
                                                           ' unchanged.
                                                           Return Results.Ok(New IdResponseDTO() With {.Id = CInt(docId)})
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                                       End Try
                                                   Else
                                                       Return dn
                                                   End If
                                               End Function)

    End Sub

    ' Vacia el saldo_actual de los repositorios cuyo libro no puede ver el
    ' usuario, salvo que vea todos los libros.
    Private Function SinSaldoAjeno(dt As DataTable, columnaId As String) As DataTable
        ' The table is returned untouched when the user sees every book or when either column is
        ' missing, so callers can pass tables that have no balance column.
        If VeTodosLosLibros() OrElse Not dt.Columns.Contains("saldo_actual") OrElse Not dt.Columns.Contains(columnaId) Then
            Return dt
        End If

        ' Libros que el usuario puede ver; el resto conserva el renglon de
        ' repositorio pero sin saldo.
        Dim visibles As New HashSet(Of Integer)
        ' Visible ids are read from the id column of LibrosQueVe, called with the all-books flag
        ' False because broad users were already returned above.
        For Each r As DataRow In TesoreriaPos.LibrosQueVe(Sesion.UsuarioActualID, False).Rows
            visibles.Add(Convert.ToInt32(r("id")))
        Next
        ' Rows are modified in place and the same DataTable instance is returned. Example: with
        ' visible ids 3 and 7 and catalog ids 3, 5 and 7, only row 5 gets DBNull in saldo_actual,
        ' and its row stays in the table.
        For Each r As DataRow In dt.Rows
            If Not visibles.Contains(Convert.ToInt32(r(columnaId))) Then r("saldo_actual") = DBNull.Value
        Next
        Return dt
    End Function

    ' Ve todos los libros quien tiene permiso de movimientos, repositorios,
    ' conciliacion o repositorios ajenos de tesoreria.
    Private Function VeTodosLosLibros() As Boolean
        ' OrElse stops at the first permission found. Any one of the four makes the user see every
        ' book, which the saldo, estado-cuenta, libro, catalog and detail routes all rely on.
        Return Sesion.TienePermiso("tesMovimientos") OrElse Sesion.TienePermiso("tesRepositorios") OrElse
               Sesion.TienePermiso("tesConciliacion") OrElse Sesion.TienePermiso("tesRepositoriosAjenos")
    End Function

End Module
End Namespace
