' Exposes the HTTP endpoints for the hermanas: the bandeja of purchases and returns to resolve,
' the long-poll notice, the at-cost canal, the deposits, cuadre and config, the pedidos to a
' hermana, and the catalog audit. Mapear registers all of them on a WebApplication. Most handlers
' first ask PermisosApi for a denial result and return it when it is not Nothing. They then call
' one Pos module and turn any exception into a 400 carrying its message. The private helpers at
' the top decide who may resolve a bandeja entry and which users get the purchase-only view.
Imports System.Data.Common
Imports Microsoft.AspNetCore.Builder
Imports Npgsql
Imports TELTAREL.CanalHermanaPos
Imports TELTAREL.HermanasAlCostoPos
Imports TELTAREL.HermanasPedidosPos

Namespace TELTAREL
''' <summary>
''' The module holds no mutable state; its only field is a fixed permission list, and handlers read
''' the current user from Sesion at request time.
''' </summary>
Public Module HermanasEndpoints

    ' ---- devolucion / compra por recibir de las hermanas --------------------

    Private ReadOnly PermisosParaResolverAlguna() As String = {"cxpCompra", "posDevoluciones",
        "cxpDevoluciones", "cxcCobranza", "cxpPago", "posVenta"}

    ''' <summary>Resolver una bandeja demanda el permiso del documento que se resuelve.
    ''' Si ese permiso es cxpCompra, tambien basta el turno de COMPRAS.</summary>
    Private Function DenegadoResolver(clase As String) As Microsoft.AspNetCore.Http.IResult
        ' Callers treat a Nothing result as allowed and return anything else as the response. So
        ' the permission that matters is whatever PermisoParaResolver maps the class to.
        Dim permiso = HermanasBandejaPos.PermisoParaResolver(clase)
        If permiso = "cxpCompra" Then Return PermisosApi.DenegadoSalvoTurno("COMPRAS", permiso)
        Return PermisosApi.Denegado(permiso)
    End Function

    ''' <summary>Quien no tiene cxpCompra, cxpConsultaCompras ni hermanasMovimientos
    ''' (la caja) solo ve las compras.</summary>
    Private Function SoloPorLaCaja() As Boolean
        ' True only when all three permissions are missing; a user with any one of them gets the
        ' full bandeja and movimientos. This is the check that narrows the view for a user let in
        ' only by the COMPRAS shift.
        Return Not Sesion.TienePermiso("cxpCompra") AndAlso
               Not Sesion.TienePermiso("cxpConsultaCompras") AndAlso
               Not Sesion.TienePermiso("hermanasMovimientos")
    End Function

    ''' <summary>
    ''' Exact match on two class names. Any other class, including an empty or Nothing one, counts
    ''' as not a purchase and is dropped from the narrowed views.
    ''' </summary>
    Private Function EsDeCompra(clase As String) As Boolean
        Return clase = "COMPRA_POR_RECIBIR" OrElse clase = "COMPRA_CORREGIDA"
    End Function

    ''' <summary>
    ''' Only maps handlers, so permission checks and Sesion reads happen per request, not here.
    ''' Route segments such as {id} and {clienteId} bind to the same-named lambda parameters. Other
    ''' simple parameters bind from the query string and DTO parameters from the body.
    ''' </summary>
    Sub Mapear(app As WebApplication)

        app.MapGet("/api/hermanas/bandeja", Function(estado As String) As Microsoft.AspNetCore.Http.IResult
                                                Dim deniego = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra", "cxpConsultaCompras")
                                                If deniego IsNot Nothing Then Return deniego
                                                Try
                                                    ' A missing estado arrives as Nothing and is sent to
                                                    ' Listar as an empty string. The purchase-only
                                                    ' filter runs after Listar returns, so only the
                                                    ' response is narrowed, into a new list built by
                                                    ' ToList.
                                                    Dim bandeja = HermanasBandejaPos.Listar(If(estado, ""))
                                                    ' a la caja solo le llegan las compras, no las devoluciones.
                                                    If SoloPorLaCaja() Then bandeja = bandeja.Where(Function(x) EsDeCompra(x.Clase)).ToList()
                                                    Return Microsoft.AspNetCore.Http.Results.Ok(bandeja)
                                                Catch ex As Exception
                                                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        app.MapGet("/api/hermanas/bandeja/{id}/renglones",
            Function(id As Long) As Microsoft.AspNetCore.Http.IResult
                ' This gate adds hermanasMovimientos to what the bandeja list asks for. The lines
                ' come back as Renglones returns them, with no purchase-only narrowing applied
                ' here.
                Dim deniego = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra", "hermanasMovimientos", "cxpConsultaCompras")
                If deniego IsNot Nothing Then Return deniego
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasBandejaPos.Renglones(id))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' las ordenes por surtir de un almacen, para POS.
        app.MapGet("/api/hermanas/ordenes-por-surtir", Function(almacenId As Integer) As Microsoft.AspNetCore.Http.IResult
                                                           ' Gated by the POS permissions rather than the
                                                           ' purchase ones. almacenId is a non-nullable Integer
                                                           ' from the query, so a missing or non-numeric value
                                                           ' is rejected by the binder before the lambda runs.
                                                           Dim deniego = PermisosApi.Denegado("posVenta", "posDocRemision")
                                                           If deniego IsNot Nothing Then Return deniego
                                                           Try
                                                               Return Microsoft.AspNetCore.Http.Results.Ok(HermanasBandejaPos.OrdenesPorSurtir(almacenId))
                                                           Catch ex As Exception
                                                               Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' los pedidos por surtir de un almacen para la caja de POS. Va bajo el mismo
        ' permiso de POS.
        app.MapGet("/api/pos/pedidos-por-surtir", Function(almacenId As Integer) As Microsoft.AspNetCore.Http.IResult
                                                      ' Same gate and binding as ordenes-por-surtir, but
                                                      ' the data comes from PedidosCajaPos.PorSurtir.
                                                      Dim deniego = PermisosApi.Denegado("posVenta", "posDocRemision")
                                                      If deniego IsNot Nothing Then Return deniego
                                                      Try
                                                          Return Microsoft.AspNetCore.Http.Results.Ok(PedidosCajaPos.PorSurtir(almacenId))
                                                      Catch ex As Exception
                                                          Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' los movimientos de compras entre las hermanas, por estado y dirección
        app.MapGet("/api/hermanas/movimientos", Function(direccion As String, estado As String) As Microsoft.AspNetCore.Http.IResult
                                                    Dim deniego = PermisosApi.DenegadoSalvoTurno("COMPRAS", "hermanasMovimientos", "cxpCompra")
                                                    If deniego IsNot Nothing Then Return deniego
                                                    Try
                                                        ' RevisarSiToca runs on every call before the list
                                                        ' is read, inside the Try. An exception from it
                                                        ' comes back as a 400 and no list is returned.
                                                        HermanasSubidaPos.RevisarSiToca()
                                                        If Not SoloPorLaCaja() Then
                                                            ' Users with any of the three permissions get
                                                            ' Movimientos with the direccion and estado they
                                                            ' sent. A missing value is passed as an empty
                                                            ' string.
                                                            Return Microsoft.AspNetCore.Http.Results.Ok(HermanasBandejaPos.Movimientos(If(direccion, ""), If(estado, "")))
                                                        End If
                                                        ' The narrowed view ignores the requested direccion,
                                                        ' asks for "RECIBIDO" and keeps only purchase
                                                        ' classes. For example, a cash-only request with
                                                        ' direccion=ENVIADO still gets received purchases.
                                                        Dim movimientos = HermanasBandejaPos.Movimientos("RECIBIDO", If(estado, "")).Where(Function(x) EsDeCompra(x.Clase)).ToList()
                                                        Return Microsoft.AspNetCore.Http.Results.Ok(movimientos)
                                                    Catch ex As Exception
                                                        Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        ' recibir (compra de la hermana) y confirmar (devolucion de la caja) son el
        ' mismo acto: las dos rutas van al mismo manejador.
        For Each ruta In {"/api/hermanas/bandeja/{id}/recibir", "/api/hermanas/bandeja/{id}/confirmar"}
            ' The loop maps two routes to one lambda that never reads ruta, so both routes behave
            ' identically.
            app.MapPost(ruta,
                Function(id As Long, req As ResolverBandejaRequestDTO) As Microsoft.AspNetCore.Http.IResult
                    ' el permiso lo da el documento que se resuelve.
                    Dim deniego = PermisosApi.Denegado(PermisosParaResolverAlguna)
                    If deniego IsNot Nothing Then Return deniego
                    Try
                        ' The class lookup is inside the Try, so if ClaseDe throws for an id, the
                        ' client gets a 400 with that message.
                        Dim denegoDoc = DenegadoResolver(HermanasBandejaPos.ClaseDe(id))
                        If denegoDoc IsNot Nothing Then Return denegoDoc
                        ' Confirmar is reached only after both the coarse and the class-specific
                        ' checks pass. It gets the session user and the body, and the id it
                        ' returns is sent back in DocumentoIdResponseDTO.
                        Dim docId = HermanasBandejaPos.Confirmar(id, Sesion.UsuarioActualID, req)
                        Return Microsoft.AspNetCore.Http.Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                    Catch ex As Exception
                        Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)
        Next

        ' el polling de aviso: con la generación que tiene, quien pregunta se queda
        ' esperando hasta 25 segundos a que llegue algo nuevo o a que se desconecte.
        app.MapGet("/api/hermanas/por-recibir/esperar", Async Function(gen As Long?, ctx As Microsoft.AspNetCore.Http.HttpContext) As Task(Of Microsoft.AspNetCore.Http.IResult)
                                                            Dim deniego = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra", "hermanasMovimientos")
                                                            If deniego IsNot Nothing Then Return deniego
                                                            ' This call and the wait below sit outside the Try,
                                                            ' so an exception from either is not turned into a
                                                            ' 400 by this handler.
                                                            HermanasSubidaPos.RevisarSiToca()
                                                            ' A missing gen is treated as 0 by
                                                            ' GetValueOrDefault. The wait is capped at 25000 ms
                                                            ' and ends early through ctx.RequestAborted. The
                                                            ' generation it returns is echoed in the reply for
                                                            ' the client to send on its next call.
                                                            Dim nueva = Await HermanasBandejaPos.EsperarLlegada(gen.GetValueOrDefault(), 25000, ctx.RequestAborted)
                                                            Try
                                                                ' Pendientes is read after the wait finishes, so it
                                                                ' reflects the state when the reply is built, not
                                                                ' when the request arrived.
                                                                Return Microsoft.AspNetCore.Http.Results.Ok(New HermanasBandejaPos.EsperaPorRecibirDTO With {.Generacion = nueva, .Pendientes = HermanasBandejaPos.PorRecibirAviso()})
                                                            Catch ex As Exception
                                                                Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        ' ---- canal al costo ------------------------
        ' estado, prender/apagar, subida, revisar, reenviar y descartar.

        app.MapGet("/api/hermanas/canal", Function() As Microsoft.AspNetCore.Http.IResult
                                              Dim deniego = PermisosApi.Denegado("sisHermanas")
                                              If deniego IsNot Nothing Then Return deniego
                                              Try
                                                  ' The canal status needs sisHermanas; the subida
                                                  ' route returns this same Estado after saving.
                                                  Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.Estado())
                                              Catch ex As Exception
                                                  Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                              End Try
                                          End Function)

        app.MapPost("/api/hermanas/canal",
            Function(valor As Boolean?) As Microsoft.AspNetCore.Http.IResult
                Dim deniego = PermisosApi.Denegado("sisHermanas")
                If deniego IsNot Nothing Then Return deniego
                ' valor is a nullable query value. Without it the handler answers 400 before
                ' touching the canal, so the switch never falls back to on or off.
                If Not valor.HasValue Then Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta valor=true|false."})
                Try
                    ' Prender gets the user's name, while reenviar and descartar pass the user id.
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.Prender(valor.Value, Sesion.Actual.NombreUsuarioActual))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/hermanas/canal/subida",
            Function(req As CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim deniego = PermisosApi.Denegado("sisHermanas")
                If deniego IsNot Nothing Then Return deniego
                Try
                    ' For a Date, Nothing is the default value, so a missing body or missing date
                    ' sends a null Date? to GuardarDesde. Any other date is cut to midnight with
                    ' .Date; a value at 15:30 is sent as 00:00 of the same day. Casting both
                    ' branches to Date? keeps the null from becoming the Date default.
                    HermanasSubidaPos.GuardarDesde(If(req IsNot Nothing AndAlso req.Fecha <> Nothing,
                        CType(req.Fecha.Date, Date?), CType(Nothing, Date?)), Sesion.Actual.NombreUsuarioActual)
                    ' The reply is the canal's fresh Estado, read after GuardarDesde, not a simple
                    ' message.
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.Estado())
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' "Revisar ahora": busca lo que llegó de las hermanas sin esperar al cron.
        app.MapPost("/api/hermanas/canal/subida/revisar", Function() As Microsoft.AspNetCore.Http.IResult
                                                              ' Revisar runs before RevisarRemotas. If the first
                                                              ' throws, the second is not run and the client sees
                                                              ' only the error.
                                                              Dim deniego = PermisosApi.Denegado("sisHermanas", "cxpCompra")
                                                              If deniego IsNot Nothing Then Return deniego
                                                              Try
                                                                  ' las compras de hermanas por recibir
                                                                  Dim llegaron = HermanasSubidaPos.Revisar()
                                                                  ' las devoluciones por confirmar
                                                                  Dim salieron = HermanasCrucesPos.RevisarRemotas()
                                                                  ' With llegaron 2 and salieron 0 the text is "2
                                                                  ' compra(s) de hermanas por recibir.". With llegaron
                                                                  ' 0 and salieron 3 it is "0 compra(s) de hermanas
                                                                  ' por recibir y 3 devolucion(es) por confirmar.".
                                                                  ' When both are 0 it is the fixed no-news text.
                                                                  Return Microsoft.AspNetCore.Http.Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = If(llegaron + salieron = 0, "No llego nada nuevo de las hermanas.",
                                                                          llegaron & " compra(s) de hermanas por recibir" &
                                                                          If(salieron > 0, " y " & salieron & " devolucion(es) por confirmar", "") & ".")})
                                                              Catch ex As Exception
                                                                  Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                              End Try
                                                          End Function)

        ' reenvía los documentos de la cola desde una fecha.
        app.MapPost("/api/hermanas/canal/reenviar",
            Function(req As CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim deniego = PermisosApi.Denegado("sisHermanas")
                If deniego IsNot Nothing Then Return deniego
                ' Unlike subida, the date is required here: the Date default counts as missing and
                ' yields a 400. The full Fecha, time of day included, goes to ReenviarDesde.
                If req Is Nothing OrElse req.Fecha = Nothing Then Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la fecha desde la que se reenvia."})
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.ReenviarDesde(req.Fecha, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' descarta los documentos de la cola anteriores a una fecha.
        app.MapPost("/api/hermanas/canal/descartar",
            Function(req As CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim deniego = PermisosApi.Denegado("sisHermanas")
                If deniego IsNot Nothing Then Return deniego
                ' Same required-date rule as reenviar. Motivo is passed as sent and may be
                ' Nothing.
                If req Is Nothing OrElse req.Fecha = Nothing Then Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la fecha antes de la cual se descarta."})
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.DescartarAntesDe(req.Fecha, req.Motivo, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ligar un renglón de la bandeja a un artículo del catálogo antes de confirmar.
        app.MapPost("/api/hermanas/bandeja/{id}/ligar",
            Function(id As Long, req As LigarRenglonBandejaDTO) As Microsoft.AspNetCore.Http.IResult
                ' Linking needs only cxpCompra or the COMPRAS shift, not the class-specific
                ' resolve permission that recibir and rechazar demand.
                Dim deniego = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra")
                If deniego IsNot Nothing Then Return deniego
                Try
                    ' req is not checked for Nothing, so a missing body throws at req.Indice
                    ' inside the Try. It comes back as a 400 with the exception message.
                    HermanasBandejaPos.LigarRenglon(id, req.Indice, req.ArticuloId, Sesion.UsuarioActualID)
                    Return Microsoft.AspNetCore.Http.Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ligado."})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' rechazar pide el mismo permiso que resolver, no solo el de Compras.
        app.MapPost("/api/hermanas/bandeja/{id}/rechazar",
            Function(id As Long, req As ResolverBandejaRequestDTO) As Microsoft.AspNetCore.Http.IResult
                ' Same two-step gate as recibir and confirmar: the coarse list first, then the
                ' permission for the entry's class.
                Dim deniego = PermisosApi.Denegado(PermisosParaResolverAlguna)
                If deniego IsNot Nothing Then Return deniego
                Try
                    Dim denegoDoc = DenegadoResolver(HermanasBandejaPos.ClaseDe(id))
                    If denegoDoc IsNot Nothing Then Return denegoDoc
                    ' req?.Motivo lets the body be absent, in which case Rechazar gets Nothing as
                    ' the reason.
                    HermanasBandejaPos.Rechazar(id, Sesion.UsuarioActualID, req?.Motivo)
                    Return Microsoft.AspNetCore.Http.Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Rechazada. La otra empresa lo vera en lo que envio."})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---- depositos de las hermanas -------------------------------

        app.MapGet("/api/hermanas/depositos-por-recibir", Function() As Microsoft.AspNetCore.Http.IResult
                                                              ' These two deposit routes skip PermisosApi and only
                                                              ' require a session user. A UsuarioActualID of 0
                                                              ' means none and gives a 401; otherwise the user id
                                                              ' is passed to PorRecibir.
                                                              If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                                                              Try
                                                                  Return Microsoft.AspNetCore.Http.Results.Ok(HermanasDepositosPos.PorRecibir(Sesion.UsuarioActualID))
                                                              Catch ex As Exception
                                                                  Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                              End Try
                                                          End Function)

        app.MapGet("/api/hermanas/depositos-recibidos-hoy", Function() As Microsoft.AspNetCore.Http.IResult
                                                                ' Same login-only rule; RecibidosHoy receives the
                                                                ' current user id.
                                                                If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                                                                Try
                                                                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasDepositosPos.RecibidosHoy(Sesion.UsuarioActualID))
                                                                Catch ex As Exception
                                                                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        app.MapGet("/api/hermanas", Function() As Microsoft.AspNetCore.Http.IResult
                                        ' The listing names three permissions, one more than
                                        ' cuadre, so cxpPedidoHermana appears only on this gate.
                                        Dim deniego = PermisosApi.Denegado("sisHermanas", "hermanasMovimientos", "cxpPedidoHermana")
                                        If deniego IsNot Nothing Then Return deniego
                                        Try
                                            Return Microsoft.AspNetCore.Http.Results.Ok(HermanasAlCostoPos.Listar())
                                        Catch ex As Exception
                                            Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                        End Try
                                    End Function)

        app.MapGet("/api/hermanas/{clienteId}/cuadre", Function(clienteId As Integer) As Microsoft.AspNetCore.Http.IResult
                                                           Dim deniego = PermisosApi.Denegado("sisHermanas", "hermanasMovimientos")
                                                           If deniego IsNot Nothing Then Return deniego
                                                           Try
                                                               ' The GET passes False as the last argument and the
                                                               ' POST cuadrar passes True. Otherwise both calls to
                                                               ' Cuadrar match, using the session's main branch and
                                                               ' user.
                                                               Return Microsoft.AspNetCore.Http.Results.Ok(HermanasAlCostoPos.Cuadrar(clienteId, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, False))
                                                           Catch ex As Exception
                                                               Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        app.MapPost("/api/hermanas/{clienteId}/cuadrar", Function(clienteId As Integer) As Microsoft.AspNetCore.Http.IResult
                                                             Dim deniego = PermisosApi.Denegado("sisHermanas")
                                                             If deniego IsNot Nothing Then Return deniego
                                                             ' The two Denegado calls are separate, so both
                                                             ' sisHermanas and cxcCargo must pass. The first
                                                             ' failure is the one returned.
                                                             deniego = PermisosApi.Denegado("cxcCargo")
                                                             If deniego IsNot Nothing Then Return deniego
                                                             Try
                                                                 Return Microsoft.AspNetCore.Http.Results.Ok(HermanasAlCostoPos.Cuadrar(clienteId, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, True))
                                                             Catch ex As Exception
                                                                 Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapPost("/api/hermanas/{clienteId}/config",
            Function(clienteId As Integer, vendeAlCosto As Boolean?, costoBase As String, surtidoParcial As Boolean?,
                      pagosRepositorioId As Integer?, pagosDesde As Date?, pagosBancoId As Integer?, pagosAutomatico As Boolean?,
                      soloCredito As Boolean?) As Microsoft.AspNetCore.Http.IResult
                Dim deniego = PermisosApi.Denegado("sisHermanas")
                If deniego IsNot Nothing Then Return deniego
                Try
                    ' Every config value is a query parameter and arrives as Nothing when absent.
                    ' They are forwarded as they come, so GuardarConfig decides what a missing
                    ' value means.
                    HermanasAlCostoPos.GuardarConfig(clienteId, vendeAlCosto, costoBase, surtidoParcial, Sesion.UsuarioActualID, pagosRepositorioId, pagosDesde, pagosBancoId, pagosAutomatico, soloCredito)
                    Return Microsoft.AspNetCore.Http.Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---- pedidos a la hermana -------------------------------------
        app.MapPost("/api/hermanas/pedido",
            Function(req As CrearPedidoHermanaDTO, ctx As Microsoft.AspNetCore.Http.HttpContext) As Microsoft.AspNetCore.Http.IResult
                ' un pedido a la hermana es de la caja (POS).
                Dim deniego = PermisosApi.DenegadoSalvoCaja(0, req?.CajaSesionId, "PEDIDO_HERMANA", "cxpPedidoHermana", "cxpPedidoHermana")
                ' The caja check above reads req?.CajaSesionId, so a missing body passes Nothing
                ' to the gate instead of throwing before it.
                If deniego IsNot Nothing Then Return deniego
                Try
                    ' The X-TELTAREL-Intento header is read as text: an absent header gives an
                    ' empty string, and repeated values are joined with commas. It goes to
                    ' CrearPedido with the body and the user id.
                    Dim intento = ctx.Request.Headers("X-TELTAREL-Intento").ToString()
                    Dim docId = HermanasPedidosPos.CrearPedido(req, Sesion.UsuarioActualID, intento)
                    Return Microsoft.AspNetCore.Http.Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' los pedidos a la hermana.
        app.MapGet("/api/hermanas/pedidos",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' MisPedidos takes no user argument here. The gate names three permissions, one of
                ' them the same cxpPedidoHermana that the pedido creation route uses.
                Dim deniego = PermisosApi.Denegado("cxpPedidoHermana", "cxpCompra", "hermanasMovimientos")
                If deniego IsNot Nothing Then Return deniego
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasPedidosPos.MisPedidos())
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' ---- igualar artículos con la hermana ----------------------------
        ' la auditoría compara el catálogo propio contra el de una hermana; igualar
        ' aplica los cambios.

        app.MapGet("/api/hermanas/articulos/auditoria", Function(esquema As String) As Microsoft.AspNetCore.Http.IResult
                                                            Dim deniego = PermisosApi.Denegado("invAuditoriaHermanas")
                                                            If deniego IsNot Nothing Then Return deniego
                                                            Try
                                                                ' esquema comes from the query string unchecked and
                                                                ' may be Nothing; Auditar receives it as is.
                                                                Return Microsoft.AspNetCore.Http.Results.Ok(AuditoriaProductosHermanasPos.Auditar(esquema))
                                                            Catch ex As Exception
                                                                Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        app.MapPost("/api/hermanas/articulos/igualar", Function(req As IgualarProductosRequestDTO) As Microsoft.AspNetCore.Http.IResult
                                                           Dim deniego = PermisosApi.Denegado("invAuditoriaHermanas")
                                                           If deniego IsNot Nothing Then Return deniego
                                                           Try
                                                               ' Igualar receives the bound body, Nothing included,
                                                               ' and its result is returned directly as the reply.
                                                               Return Microsoft.AspNetCore.Http.Results.Ok(AuditoriaProductosHermanasPos.Igualar(req))
                                                           Catch ex As Exception
                                                               Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

    End Sub

End Module
End Namespace
