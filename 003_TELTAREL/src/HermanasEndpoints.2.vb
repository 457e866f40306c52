' Registers the HTTP routes for exchanging documents with the "hermanas": the inbox (bandeja) of
' incoming documents, the movement log, the channel switch and its manual runs, the deposits, the
' at-cost configuration and cuadre, the pedidos between hermanas, and the article audit. Each
' handler first runs a PermisosApi check and returns its result as soon as it is not Nothing. It
' then calls one of the *Pos modules and wraps the value in Ok; any exception inside the Try comes
' back as a 400 carrying only the exception message. The current user, permissions and sucursal
' are all read from the shared Sesion state, never from the request. The module-level permission
' list and helper functions are shared by several routes, and Mapear only adds routes to the app
' it is given.
Imports Microsoft.AspNetCore.Builder

Namespace TELTAREL
Public Module HermanasEndpoints

    ''' <summary>
    ''' Coarse gate for the recibir, confirmar and rechazar routes: the request must first pass
    ''' PermisosApi.Denegado on this list. Only then is the finer, per-document check done in
    ''' DenegadoResolver.
    ''' </summary>
    Private ReadOnly PermisosParaResolverAlguna() As String =
        {"cxpCompra", "posDevoluciones", "cxpDevoluciones", "cxcCobranza", "cxpPago", "posVenta"}

    ''' <summary>
    ''' Second gate for resolving one inbox item. HermanasBandejaPos.PermisoParaResolver turns the
    ''' item's class into a single permission name, and that one permission is then checked. A
    ''' Nothing return means allowed, and callers stop only when something comes back.
    ''' </summary>
    Private Function DenegadoResolver(clase As String) As Microsoft.AspNetCore.Http.IResult
        Dim p = HermanasBandejaPos.PermisoParaResolver(clase)
        ' Only cxpCompra goes through the COMPRAS turn variant. Every other permission
        ' (devoluciones, cobranza, pago, venta) gets the plain check with no turn exception.
        If p = "cxpCompra" Then
            Return PermisosApi.DenegadoSalvoTurno("COMPRAS", p)
        End If
        Return PermisosApi.Denegado(p)
    End Function

    'False si trae el permiso de compra, de consulta de compras o
    'hermanasMovimientos - entonces no se le recorta la bandeja.
    Private Function SoloPorLaCaja() As Boolean
        ' Because the three negations are joined with AndAlso, this is True only when the user has
        ' none of the three. A user holding just cxpConsultaCompras, for example, gets False and
        ' sees the unfiltered list.
        Return Not Sesion.TienePermiso("cxpCompra") _
            AndAlso Not Sesion.TienePermiso("cxpConsultaCompras") _
            AndAlso Not Sesion.TienePermiso("hermanasMovimientos")
    End Function

    'Que caiga en Por recibir como COMPRA - no el resto de los
    'movimientos que la hermana le reporte (caja, devolucion...).
    Private Function EsDeCompra(clase As String) As Boolean
        ' Exactly these two class strings count as compra. Any other class, including Nothing
        ' (which VB compares as an empty string), is False and is dropped by the caja filter.
        Return clase = "COMPRA_POR_RECIBIR" OrElse clase = "COMPRA_CORREGIDA"
    End Function

    ''' <summary>
    ''' Each MapGet/MapPost below binds route and query values by parameter name. Complex DTO
    ''' parameters come from the JSON body.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/hermanas/bandeja",
            Function(estado As String) As Microsoft.AspNetCore.Http.IResult
                ' Viewing the list needs cxpCompra or cxpConsultaCompras, or the COMPRAS turn
                ' exception. The per-row filter below decides what is actually shown.
                Dim denegado = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra", "cxpConsultaCompras")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing estado query value arrives as Nothing and is passed on as an empty
                    ' string.
                    Dim lista = HermanasBandejaPos.Listar(If(estado, ""))
                    ' The filter runs in memory after the whole list is loaded. A caja-only user
                    ' with rows of classes COMPRA_POR_RECIBIR, DEVOLUCION and COMPRA_CORREGIDA
                    ' receives only the first and the last.
                    If SoloPorLaCaja() Then lista = lista.Where(Function(x) EsDeCompra(x.Clase)).ToList
                    Return Microsoft.AspNetCore.Http.Results.Ok(lista)
                Catch ex As Exception
                    ' Same error shape used by every route here: status 400 with
                    ' ErrorResponseDTO.Mensaje set to the exception message.
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/hermanas/bandeja/{id}/renglones",
            Function(id As Long) As Microsoft.AspNetCore.Http.IResult
                ' The rows of one item also admit hermanasMovimientos, which the list route above
                ' does not include.
                Dim denegado = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra",
                                                              "hermanasMovimientos", "cxpConsultaCompras")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasBandejaPos.Renglones(id))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Las hermanas que se surten de esta bodega - para el par del
        'movimiento cruzado.
        app.MapGet("/api/hermanas/ordenes-por-surtir",
            Function(almacenId As Integer) As Microsoft.AspNetCore.Http.IResult
                ' Gated by sales permissions rather than compras. almacenId is a non-nullable
                ' Integer, so a request without it fails the framework's binding before this code
                ' runs.
                Dim denegado = PermisosApi.Denegado("posVenta", "posDocRemision")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        HermanasBandejaPos.OrdenesPorSurtir(almacenId))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Los pedidos de mostrador por surtir - la nota de la que
        'se construye la remision.
        app.MapGet("/api/pos/pedidos-por-surtir",
            Function(almacenId As Integer) As Microsoft.AspNetCore.Http.IResult
                ' Same gate and binding rule as ordenes-por-surtir, but the data comes from
                ' PedidosCajaPos instead of the hermanas inbox.
                Dim denegado = PermisosApi.Denegado("posVenta", "posDocRemision")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        PedidosCajaPos.PorSurtir(almacenId))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Bitacora de los movimientos que manda o recibe la hermana.
        app.MapGet("/api/hermanas/movimientos",
            Function(direccion As String, estado As String) As Microsoft.AspNetCore.Http.IResult
                ' hermanasMovimientos comes first here, but cxpCompra and the COMPRAS turn
                ' exception also open the log.
                Dim denegado = PermisosApi.DenegadoSalvoTurno("COMPRAS", "hermanasMovimientos", "cxpCompra")
                If denegado IsNot Nothing Then Return denegado
                Try
                    'Antes de armar la lista, se revisa si ya toca
                    'la subida.
                    HermanasSubidaPos.RevisarSiToca()
                    ' A caja-only user gets a fixed view. The direccion sent is ignored and
                    ' "RECIBIDO" is forced, so a request with direccion=ENVIADO still returns
                    ' received compra rows only.
                    If SoloPorLaCaja() Then
                        'Solo por la caja - solo lo recibido que es
                        'de compra.
                        Dim lista = HermanasBandejaPos.Movimientos("RECIBIDO", If(estado, "")).
                            Where(Function(x) EsDeCompra(x.Clase)).ToList
                        Return Microsoft.AspNetCore.Http.Results.Ok(lista)
                    End If
                    ' Everyone else gets the log for the requested direction and estado, each
                    ' turned into an empty string when absent.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        HermanasBandejaPos.Movimientos(If(direccion, ""), If(estado, "")))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The same handler is registered under both paths, and both end in
        ' HermanasBandejaPos.Confirmar. rutaBandeja only picks the route and is not read inside
        ' the lambda.
        For Each rutaBandeja In {"/api/hermanas/bandeja/{id}/recibir", "/api/hermanas/bandeja/{id}/confirmar"}
            app.MapPost(rutaBandeja, Function(id As Long, req As ResolverBandejaRequestDTO) As Microsoft.AspNetCore.Http.IResult
            ' Coarse check against the shared list; the item's own class is checked next.
            Dim denegado = PermisosApi.Denegado(PermisosParaResolverAlguna)
            If denegado IsNot Nothing Then Return denegado
            Try
                ' Looking up the class sits inside the Try, so an id that ClaseDe cannot resolve
                ' comes back as a 400 with its message.
                Dim denegoDoc = DenegadoResolver(HermanasBandejaPos.ClaseDe(id))
                If denegoDoc IsNot Nothing Then Return denegoDoc
                ' Confirmar gets the item id, the current user and the request body, and returns
                ' the id of the resulting document, which is sent back in DocumentoIdResponseDTO.
                Dim docId = HermanasBandejaPos.Confirmar(id, Sesion.UsuarioActualID, req)
                Return Microsoft.AspNetCore.Http.Results.Ok(
                    New DocumentoIdResponseDTO With {.DocumentoId = docId})
            Catch ex As Exception
                Return Microsoft.AspNetCore.Http.Results.BadRequest(
                    New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
            End Function)
        Next

        'Espera larga a que llegue algo del canal - devuelve al ver
        'la generacion actual apenas sube, o lo que llega en 25
        'segundos. El pendiente se lee en el acto, con su contador
        'fresco - no se arma el conteo desde esperar larga.
        app.MapGet("/api/hermanas/por-recibir/esperar",
            Async Function(gen As Long?, ctx As Microsoft.AspNetCore.Http.HttpContext) As Task(Of Microsoft.AspNetCore.Http.IResult)
                ' Long-poll route. The caller sends the last generation it saw and gets back the
                ' current one along with a fresh count of pending items.
                Dim denegado = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra", "hermanasMovimientos")
                If denegado IsNot Nothing Then Return denegado
                ' Before waiting, the same due-check as the movimientos log is run, so a poll can
                ' also trigger it.
                HermanasSubidaPos.RevisarSiToca()
                ' A missing gen becomes 0 through GetValueOrDefault. The wait is capped at 25000
                ' ms, and RequestAborted is passed so a client that disconnects can end the wait
                ' early.
                Dim generacion = Await HermanasBandejaPos.EsperarLlegada(gen.GetValueOrDefault(), 25000,
                                                                         ctx.RequestAborted)
                Try
                    ' PorRecibirAviso is called only after the wait ends, so the count reflects
                    ' the moment the response is built rather than the moment the request arrived.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New HermanasBandejaPos.EsperaPorRecibirDTO With {
                            .Generacion = generacion,
                            .Pendientes = HermanasBandejaPos.PorRecibirAviso()})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'El canal a las hermanas del sistema - la salud de la
        'Subida y la Bajada.
        app.MapGet("/api/hermanas/canal",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' Reading the channel state needs sisHermanas alone, the same permission as every
                ' other canal route except the manual revisar.
                Dim denegadoGet = PermisosApi.Denegado("sisHermanas")
                If denegadoGet IsNot Nothing Then Return denegadoGet
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.Estado())
                Catch ex2 As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex2.Message})
                End Try
            End Function)

        'Prender o apagar el canal.
        app.MapPost("/api/hermanas/canal",
            Function(valor As Boolean?) As Microsoft.AspNetCore.Http.IResult
                Dim denegado = PermisosApi.Denegado("sisHermanas")
                If denegado IsNot Nothing Then Return denegado
                ' valor binds from the query string (for example ?valor=true). If it is absent,
                ' the request is refused before anything is changed.
                If Not valor.HasValue Then
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = "Falta valor=true|false."})
                End If
                Try
                    ' Prender takes the user's name, not the numeric id used by reenviar and
                    ' descartar, and its returned state is sent back as is.
                    Dim estado = CanalHermanaPos.Prender(valor.Value, Sesion.Actual.NombreUsuarioActual)
                    Return Microsoft.AspNetCore.Http.Results.Ok(estado)
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '"Checar hermana" a mano: desde la fecha que mande -
        'si no manda fecha, la ventana por default.
        app.MapPost("/api/hermanas/canal/subida",
            Function(req As CanalHermanaPos.CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim denegado = PermisosApi.Denegado("sisHermanas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    'Solo el dia, y solo si llego una fecha real; si
                    'no, se manda vacio y la ventana la resuelve.
                    Dim desde As Date? = If(req IsNot Nothing AndAlso req.Fecha <> Date.MinValue,
                                            CType(req.Fecha.Date, Date?), Nothing)
                    ' The response reads the channel state after GuardarDesde, so the caller sees
                    ' the saved start at once.
                    HermanasSubidaPos.GuardarDesde(desde, Sesion.Actual.NombreUsuarioActual)
                    Return Microsoft.AspNetCore.Http.Results.Ok(CanalHermanaPos.Estado())
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Revisar a mano lo que llego de las hermanas: compras por
        'recibir y devoluciones por confirmar.
        app.MapPost("/api/hermanas/canal/subida/revisar",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' Unlike the other canal routes, this one also names cxpCompra.
                Dim denegado = PermisosApi.Denegado("sisHermanas", "cxpCompra")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Both calls return counts that only build the message. Compras are checked
                    ' through HermanasSubidaPos and devoluciones through HermanasCrucesPos, in
                    ' that order.
                    Dim compras = HermanasSubidaPos.Revisar()
                    Dim devoluciones = HermanasCrucesPos.RevisarRemotas()
                    ' With compras=2 and devoluciones=0 the text is "2 compra(s) de hermanas por
                    ' recibir.". With compras=0 and devoluciones=1 it is "0 compra(s) de hermanas
                    ' por recibir y 1 devolucion(es) por confirmar.". Only 0 and 0 gives the "No
                    ' llego nada nuevo" text.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New ResultadoSimpleDTO With {.Exito = True,
                            .Mensaje = If(compras + devoluciones = 0,
                                "No llego nada nuevo de las hermanas.",
                                CStr(compras) & " compra(s) de hermanas por recibir" &
                                If(devoluciones > 0, " y " & CStr(devoluciones) & " devolucion(es) por confirmar", "") &
                                ".")})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/hermanas/canal/reenviar",
            Function(req As CanalHermanaPos.CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim denegado = PermisosApi.Denegado("sisHermanas")
                If denegado IsNot Nothing Then Return denegado
                ' Unlike subida, a date is mandatory here, and the full value including any time
                ' part is passed to ReenviarDesde.
                If req Is Nothing OrElse req.Fecha = Date.MinValue Then
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = "Falta la fecha desde la que se reenvia."})
                End If
                Try
                    ' ReenviarDesde gets the user id and returns the value that is sent back to
                    ' the caller.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        CanalHermanaPos.ReenviarDesde(req.Fecha, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/hermanas/canal/descartar",
            Function(req As CanalHermanaPos.CanalHermanaFechaDTO) As Microsoft.AspNetCore.Http.IResult
                Dim denegado = PermisosApi.Denegado("sisHermanas")
                If denegado IsNot Nothing Then Return denegado
                ' Same mandatory-date rule as reenviar. Here the date is the cutoff before which
                ' items are discarded.
                If req Is Nothing OrElse req.Fecha = Date.MinValue Then
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = "Falta la fecha antes de la cual se descarta."})
                End If
                Try
                    ' Motivo is passed as received and may be Nothing when the body leaves it out.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        CanalHermanaPos.DescartarAntesDe(req.Fecha, req.Motivo, Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Ligar el renglon con el producto propio.
        app.MapPost("/api/hermanas/bandeja/{id}/ligar",
            Function(id As Long, req As LigarRenglonBandejaDTO) As Microsoft.AspNetCore.Http.IResult
                ' Linking needs cxpCompra or the COMPRAS turn exception, whatever the item's
                ' class.
                Dim denegadoLigar = PermisosApi.DenegadoSalvoTurno("COMPRAS", "cxpCompra")
                If denegadoLigar IsNot Nothing Then Return denegadoLigar
                Try
                    ' req is read without a null check, so a request with no body throws inside
                    ' the Try and returns a 400. Indice selects the row within item id, and
                    ' ArticuloId is the own product it is tied to.
                    HermanasBandejaPos.LigarRenglon(id, req.Indice, req.ArticuloId, Sesion.UsuarioActualID)
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Ligado."})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Rechazar - la otra empresa ve el motivo en lo que envio.
        app.MapPost("/api/hermanas/bandeja/{id}/rechazar",
            Function(id As Long, req As ResolverBandejaRequestDTO) As Microsoft.AspNetCore.Http.IResult
                ' Same two-step gate as recibir/confirmar: first the shared list, then the
                ' permission for the item's class.
                Dim denegado = PermisosApi.Denegado(PermisosParaResolverAlguna)
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim denegoDoc = DenegadoResolver(HermanasBandejaPos.ClaseDe(id))
                    If denegoDoc IsNot Nothing Then Return denegoDoc
                    ' req?.Motivo lets a call with no body go through with a Nothing motivo.
                    HermanasBandejaPos.Rechazar(id, Sesion.UsuarioActualID, req?.Motivo)
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New ResultadoSimpleDTO With {.Exito = True,
                            .Mensaje = "Rechazada. La otra empresa lo vera en lo que envio."})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Depositos de hermanas que todavia no se reciben.
        app.MapGet("/api/hermanas/depositos-por-recibir",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' There is no PermisosApi check here. Any session with a non-zero user id passes;
                ' a zero id gets 401 instead of the 403-style denial used elsewhere.
                If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                Try
                    ' The user id is passed to PorRecibir, so what is returned depends on the
                    ' session user.
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        HermanasDepositosPos.PorRecibir(Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Lo que ya se recibio hoy.
        app.MapGet("/api/hermanas/depositos-recibidos-hoy",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' Same session-only rule as depositos-por-recibir, with the list coming from
                ' RecibidosHoy for that user.
                If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        HermanasDepositosPos.RecibidosHoy(Sesion.UsuarioActualID))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '===== Hermanas al Costo (la configuracion, el cuadre y las
        '      ordenes de compra entre hermanas) =====

        app.MapGet("/api/hermanas",
            Function() As Microsoft.AspNetCore.Http.IResult
                'La tabla de hermanas la ve quien las maneja (sisHermanas),
                'hermanasMovimientos o cxpPedidoHermana.
                Dim denegadoLista = PermisosApi.Denegado("sisHermanas", "hermanasMovimientos", "cxpPedidoHermana")
                If denegadoLista IsNot Nothing Then Return denegadoLista
                Try
                    ' Listar takes no arguments, so everyone who passes the gate gets the same
                    ' table.
                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasAlCostoPos.Listar())
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'El cuadre de la hermana. Lo ven quienes las manejan.
        app.MapGet("/api/hermanas/{clienteId}/cuadre",
            Function(clienteId As Integer) As Microsoft.AspNetCore.Http.IResult
                ' Viewing the cuadre excludes cxpPedidoHermana, which the list route above allows.
                Dim denegadoAccion = PermisosApi.Denegado("sisHermanas", "hermanasMovimientos")
                If denegadoAccion IsNot Nothing Then Return denegadoAccion
                Try
                    ' The cuadre uses the session's main sucursal and user. The last argument,
                    ' False here and True in the cuadrar POST, is the only difference between the
                    ' two calls.
                    Dim cuadre = HermanasAlCostoPos.Cuadrar(clienteId, Sesion.SucursalPrincipalID,
                                                            Sesion.UsuarioActualID, False)
                    Return Microsoft.AspNetCore.Http.Results.Ok(cuadre)
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Meter el cuadre a mano - solo con sisHermanas y cxcCargo.
        app.MapPost("/api/hermanas/{clienteId}/cuadrar",
            Function(clienteId As Integer) As Microsoft.AspNetCore.Http.IResult
                ' The two checks run one after the other, so both sisHermanas and cxcCargo are
                ' required. A user missing both gets the sisHermanas denial first.
                Dim denegadoCuadrarHe = PermisosApi.Denegado("sisHermanas")
                If denegadoCuadrarHe IsNot Nothing Then Return denegadoCuadrarHe
                Dim denegadoCuadrar = PermisosApi.Denegado("cxcCargo")
                If denegadoCuadrar IsNot Nothing Then Return denegadoCuadrar
                Try
                    Dim cuadre = HermanasAlCostoPos.Cuadrar(clienteId, Sesion.SucursalPrincipalID,
                                                            Sesion.UsuarioActualID, True)
                    Return Microsoft.AspNetCore.Http.Results.Ok(cuadre)
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The settings bind from the query string. The nullable types let any absent value reach
        ' GuardarConfig as Nothing, and costoBase arrives as Nothing when it is not sent.
        app.MapPost("/api/hermanas/{clienteId}/config",
            Function(clienteId As Integer, vendeAlCosto As Boolean?, costoBase As String,
                     surtidoParcial As Boolean?, pagosRepositorioId As Integer?,
                     pagosDesde As Date?, pagosBancoId As Integer?,
                     pagosAutomatico As Boolean?) As Microsoft.AspNetCore.Http.IResult
                Dim denegadoConfig = PermisosApi.Denegado("sisHermanas")
                If denegadoConfig IsNot Nothing Then Return denegadoConfig
                Try
                    HermanasAlCostoPos.GuardarConfig(clienteId, vendeAlCosto, costoBase,
                                                     surtidoParcial, Sesion.UsuarioActualID,
                                                     pagosRepositorioId, pagosDesde, pagosBancoId,
                                                     pagosAutomatico)
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    ' The ArgumentException branch returns the same 400 body as the general
                    ' branch; being listed first, it catches those errors before the general
                    ' branch.
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '===== Pedido a las hermanas (el pedido entre hermanas) =====

        app.MapPost("/api/hermanas/pedido",
            Function(req As HermanasPedidosPos.CrearPedidoHermanaDTO,
                     ctx As Microsoft.AspNetCore.Http.HttpContext) As Microsoft.AspNetCore.Http.IResult
                'Pedido a hermana desde la caja (PEDIDO_HERMANA) - igual
                'que el pedido normal.
                Dim denegadoPedido = PermisosApi.DenegadoSalvoCaja(0, req?.CajaSesionId,
                    "PEDIDO_HERMANA", "cxpPedidoHermana", "cxpPedidoHermana")
                If denegadoPedido IsNot Nothing Then Return denegadoPedido
                Try
                    ' A missing header yields an empty StringValues, whose ToString is an empty
                    ' string. The raw header text is passed to CrearPedido unchanged.
                    Dim intento = ctx.Request.Headers("X-TELTAREL-Intento").ToString
                    ' CrearPedido returns the new document id, sent back the same way as in
                    ' recibir/confirmar.
                    Dim docId = HermanasPedidosPos.CrearPedido(req, Sesion.UsuarioActualID, intento)
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        New DocumentoIdResponseDTO With {.DocumentoId = docId})
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Lo que se le ha mandado pedir a las hermanas.
        app.MapGet("/api/hermanas/pedidos",
            Function() As Microsoft.AspNetCore.Http.IResult
                ' The list of pedidos sent opens to cxpPedidoHermana, cxpCompra or
                ' hermanasMovimientos. MisPedidos takes no arguments.
                Dim denegadoLista = PermisosApi.Denegado("cxpPedidoHermana", "cxpCompra", "hermanasMovimientos")
                If denegadoLista IsNot Nothing Then Return denegadoLista
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(HermanasPedidosPos.MisPedidos())
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '===== El hermanamiento de articulos =====

        'Espejo de cada artículo, los iguales, los hermanos y los que
        'faltan del lado de las hermanas.
        app.MapGet("/api/hermanas/articulos/auditoria",
            Function(esquema As String) As Microsoft.AspNetCore.Http.IResult
                ' esquema is passed to Auditar as received from the query string and may be
                ' Nothing.
                Dim denegado = PermisosApi.Denegado("invAuditoriaHermanas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        AuditoriaProductosHermanasPos.Auditar(esquema))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '"Igualar productos" - crea en la hermana el producto que existe
        'de nuestro lado.
        app.MapPost("/api/hermanas/articulos/igualar",
            Function(req As IgualarProductosRequestDTO) As Microsoft.AspNetCore.Http.IResult
                ' Same permission as the audit. The request body goes to Igualar unchecked, and
                ' its return value is sent back as is.
                Dim denegado = PermisosApi.Denegado("invAuditoriaHermanas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Microsoft.AspNetCore.Http.Results.Ok(
                        AuditoriaProductosHermanasPos.Igualar(req))
                Catch ex As Exception
                    Return Microsoft.AspNetCore.Http.Results.BadRequest(
                        New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
