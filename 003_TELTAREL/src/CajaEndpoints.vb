Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Endpoints de cajas y turnos en el servidor.
''' </summary>
Public Module CajaEndpoints

    ''' <summary>Valida que la operacion de caja se haga a nombre del usuario dueño de la sesion.
    ''' Exige estar logueado (usuario de la sesion > 0).</summary>
    Private Function ValidarUsuarioDeLaSesion(usuarioIdDelBody As Integer) As IResult
        If Sesion.UsuarioActualID = 0 OrElse usuarioIdDelBody <> Sesion.UsuarioActualID Then
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida: la operacion no corresponde al usuario de la sesion."})
        End If
        Return Nothing
    End Function

    ''' <summary>Para consultar el turno de OTRO usuario se requiere permiso de supervision
    ''' (turnos abiertos / cortes). Sin permiso se fuerza el propio usuario de la sesion,
    ''' para que no se pueda consultar el turno de un tercero solo conociendo su id.</summary>
    Private Function UsuarioQuePuedeConsultar(usuarioId As Integer) As Integer
        If usuarioId = Sesion.UsuarioActualID Then Return usuarioId
        If Sesion.TienePermiso("posTurnosAbiertos") OrElse Sesion.TienePermiso("posCortesCaja") Then Return usuarioId
        Return Sesion.UsuarioActualID
    End Function

    Public Sub Mapear(app As WebApplication)
        'Caja abierta para una sucursal y, si se pide, una caja especifica (cajaId).
        app.MapGet("/api/caja/sesion-abierta",
            Function(sucursalId As Integer, cajaId As Integer?) As IResult
                Return Results.Ok(CajaPos.ObtenerSesionAbierta(sucursalId, cajaId))
            End Function)

        'Vigencia de un turno ya elegido.
        app.MapGet("/api/caja/turno-vigencia",
            Function(sesionId As Long) As IResult
                Return Results.Ok(CajaPos.VigenciaTurno(sesionId))
            End Function)

        'El turno abierto del usuario en la sucursal.
        app.MapGet("/api/caja/sesion-abierta-usuario",
            Function(sucursalId As Integer, usuarioId As Integer) As IResult
                usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionAbiertaDelUsuario(sucursalId, usuarioId))
            End Function)

        'Turno "para cobranza" del usuario en la sucursal.
        app.MapGet("/api/caja/sesion-abierta-cobranza",
            Function(sucursalId As Integer, usuarioId As Integer) As IResult
                usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionAbiertaParaCobranza(sucursalId, usuarioId))
            End Function)

        'Turno "para remisiones" del usuario en la sucursal.
        app.MapGet("/api/caja/sesion-abierta-remisiones",
            Function(sucursalId As Integer, usuarioId As Integer) As IResult
                usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionRemisionesDelUsuario(sucursalId, usuarioId))
            End Function)

        'Cuantas cajas de remisiones hay en la sucursal.
        app.MapGet("/api/caja/cajas-remisiones/{sucursalId}",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(New DecimalResponseDTO With {.Valor = CajaPos.ContarCajasRemisiones(sucursalId)})
            End Function)

        'Turno para el pago a proveedores del usuario en la sucursal.
        app.MapGet("/api/caja/sesion-abierta-pago-proveedores",
            Function(sucursalId As Integer, usuarioId As Integer) As IResult
                usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionAbiertaParaPagoProveedores(sucursalId, usuarioId))
            End Function)

        'Turno para cobrar una DEVOLUCION A PROVEEDOR.
        app.MapGet("/api/caja/sesion-abierta-devolucion",
            Function(sucursalId As Integer, usuarioId As Integer) As IResult
                usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionAbiertaParaDevolucion(sucursalId, usuarioId))
            End Function)

        'Tipos de ticket que lleva la copia, por caja.
        app.MapGet("/api/caja/{cajaId}/copias-ticket",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(CajaPos.ObtenerCopiasTicket(cajaId))
            End Function)

        'Guarda los tipos de ticket que lleva la copia (toma la lista en crudo del body).
        app.MapPost("/api/caja/{cajaId}/copias-ticket/guardar",
            Function(cajaId As Integer, cuerpo As System.Text.Json.JsonElement) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Dim copias = CuerpoDespuesDelPermiso.Leer(Of List(Of CopiaTicketDTO))(cuerpo)
                If copias Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Se esperaba la lista de copias por tipo de ticket."})
                CajaPos.GuardarCopiasTicket(cajaId, copias)
                Return Results.Ok()
            End Function)

        'Almacen asignado a la caja (nullable = ninguno).
        app.MapGet("/api/caja/{cajaId}/almacen",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerAlmacenDeCaja(cajaId)})
            End Function)

        'Si la caja usa bascula.
        app.MapGet("/api/caja/{cajaId}/usa-bascula",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaUsaBascula(cajaId)})
            End Function)

        'Si hay cajon a disposicion de la caja: alimenta el boton de cajon del punto de venta.
        app.MapGet("/api/caja/{cajaId}/cajon-disponible",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New BooleanResponseDTO With {.Valor = ImpresionTicketServerPos.CajonDisponible(cajaId)})
            End Function)

        'Abre el cajon de la caja. Si falla, llega el error.
        app.MapPost("/api/caja/{cajaId}/abrir-cajon",
            Function(cajaId As Integer) As IResult
                'permiso "posAbrirCajon", o bien venta + el propio turno en esta caja con la concesion CAJON.
                Dim denegado As IResult = PermisosApi.Denegado("posAbrirCajon")
                If denegado IsNot Nothing AndAlso Sesion.TienePermiso("posVenta") Then
                    Dim miTurno = PermisosApi.TurnoDelUsuario()
                    If miTurno IsNot Nothing AndAlso miTurno.CajaId.HasValue AndAlso miTurno.CajaId.Value = cajaId AndAlso PermisosApi.TurnoConcede("CAJON") Then denegado = Nothing
                End If
                If denegado IsNot Nothing Then Return denegado
                Try
                    ImpresionTicketServerPos.AbrirCajon(cajaId)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Cajon abierto."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Modo de captura rapido de la caja; solo se guarda.
        app.MapPost("/api/caja/{cajaId}/modo-rapido",
            Function(cajaId As Integer, rapido As Boolean?) As IResult
                'Uso diario del punto de venta: basta el permiso de venta.
                Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If Not rapido.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta rapido."})
                CajaPos.GuardarCajaModoRapido(cajaId, rapido.Value)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Modo de captura guardado."})
            End Function)

        'Segundos de cambio configurados en la caja.
        app.MapGet("/api/caja/{cajaId}/segundos-cambio",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaSegundosCambio(cajaId)})
            End Function)

        'Quien puede entrar en esta caja.
        app.MapGet("/api/caja/{cajaId}/cajeros-permitidos",
            Function(cajaId As Integer) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(CajaPos.ObtenerCajerosPermitidos(cajaId))
            End Function)

        'Reemplaza la lista de quien puede entrar por la recibida.
        app.MapPost("/api/caja/{cajaId}/cajeros-permitidos",
            Function(cajaId As Integer, ctx As HttpContext) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Dim cajeros As List(Of Integer)
                Try
                    cajeros = ctx.Request.ReadFromJsonAsync(Of List(Of Integer))().AsTask().GetAwaiter().GetResult()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Se esperaba la lista de ids de cajeros."})
                End Try
                If cajeros Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Se esperaba la lista de ids de cajeros."})
                Try
                    CajaPos.GuardarCajerosPermitidos(cajaId, cajeros)
                    Return Results.Ok(CajaPos.ObtenerCajerosPermitidos(cajaId))
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Modos de captura y de renglones de la caja.
        app.MapPost("/api/caja/{cajaId}/modos",
            Function(cajaId As Integer, captura As String, renglones As String) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    CajaPos.GuardarModosCaja(cajaId, captura, renglones)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Modo de renglones (detalle); solo se guarda.
        app.MapPost("/api/caja/{cajaId}/modo-detalle",
            Function(cajaId As Integer, detalle As Boolean?) As IResult
                'Igual que el modo de captura: uso diario del punto de venta, basta el permiso de venta.
                Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If Not detalle.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta detalle."})
                CajaPos.GuardarCajaModoDetalle(cajaId, detalle.Value)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Modo de renglones guardado."})
            End Function)

        'Casilla de la caja - se guarda y responde.
        app.MapPost("/api/caja/{cajaId}/casilla",
            Function(cajaId As Integer, nombre As String, valor As Boolean?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                If Not valor.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta valor."})
                Try
                    CajaPos.GuardarCajaCasilla(cajaId, nombre, valor.Value)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Protocolo de la impresora - se guarda y responde.
        app.MapPost("/api/caja/{cajaId}/protocolo-impresora",
            Function(cajaId As Integer, protocolo As String) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    CajaPos.GuardarCajaProtocoloImpresora(cajaId, protocolo)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Concesiones de turno: que permisos concede el turno actual, por clave.
        app.MapGet("/api/caja/turno/concede",
            Function() As IResult
                Dim basicos() As String = {"COBRANZA", "PAGO_PROVEEDORES", "GASTOS", "DEVOLUCIONES", "MERMAS",
                    "MERMA_INVERSA", "EXISTENCIAS_GRUPO", "CREDITO_CLIENTES", "PRECIOS", "COMPRAS", "MOVIMIENTOS",
                    "CAJON", "FACTURAR", "PEDIDO_HERMANA", "TRASPASOS"}
                Return Results.Ok(basicos.ToDictionary(Function(o) o, Function(o) PermisosApi.TurnoConcede(o)))
            End Function)

        'Par Horas de turno + Permitir cruzar dia.
        app.MapPost("/api/caja/{cajaId}/turno",
            Function(cajaId As Integer, cruzaDia As Boolean?, horas As Integer?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                If Not cruzaDia.HasValue OrElse Not horas.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan cruzaDia y horas."})
                CajaPos.GuardarCajaTurno(cajaId, cruzaDia.Value, horas.Value)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
            End Function)

        'Horario (apertura-cierre) y aviso de fondo (60 minutos si no viene).
        app.MapPost("/api/caja/{cajaId}/horario",
            Function(cajaId As Integer, apertura As String, cierre As String, avisoFondoMinutos As Integer?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    CajaPos.GuardarCajaHorario(cajaId, apertura, cierre, If(avisoFondoMinutos, 60))
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Repositorios de efectivo del turno - para el selector de destino en Transferencias de Efectivo.
        app.MapGet("/api/caja/sesion/{sesionId}/repositorios-efectivo",
            Function(sesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, sesionId, "MOVIMIENTOS",
                                                                        "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(TesoreriaPos.RepositoriosEfectivoDeSesion(sesionId))
            End Function)

        'Aviso de fondo del turno.
        app.MapGet("/api/caja/sesion/{sesionId}/aviso-fondo",
            Function(sesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, sesionId, "MOVIMIENTOS",
                                                                        "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(CajaPos.AvisoFondo(sesionId))
            End Function)

        'Tickets por default de la caja (1-5).
        app.MapGet("/api/caja/{cajaId}/tickets-por-default",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerTicketsPorDefecto(cajaId)})
            End Function)
        app.MapPost("/api/caja/{cajaId}/tickets-por-default",
            Function(cajaId As Integer, tickets As Integer?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                If Not tickets.HasValue OrElse tickets.Value < 1 OrElse tickets.Value > 5 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Los tickets por default van de 1 a " & 5 & "."})
                End If
                CajaPos.GuardarTicketsPorDefecto(cajaId, tickets.Value)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
            End Function)

        'Segundos de cambio - solo guarda y responde.
        app.MapPost("/api/caja/{cajaId}/segundos-cambio",
            Function(cajaId As Integer, segundos As Integer?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                If Not segundos.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan segundos."})
                CajaPos.GuardarCajaSegundosCambio(cajaId, segundos.Value)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
            End Function)

        'Modo rapido de la caja.
        app.MapGet("/api/caja/{cajaId}/modo-rapido",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaModoRapido(cajaId)})
            End Function)

        app.MapGet("/api/caja/{cajaId}/grupo",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaGrupo(cajaId)})
            End Function)

        'Empleados para la captura en movimientos de caja.
        app.MapGet("/api/caja/empleados",
            Function(filtro As String) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoTurno("MOVIMIENTOS", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                If Not PuenteOperativoPos.EnlaceCompleto() Then Return Results.Ok(New List(Of EmpleadoCajaDTO))
                Return Results.Ok(PuenteOperativoPos.EmpleadosParaCaja(If(filtro, "")))
            End Function)

        'Vales de prestamo por entregar.
        app.MapGet("/api/caja/vales-prestamo",
            Function(sucursalId As Integer) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoTurno("MOVIMIENTOS", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(PuenteOperativoPos.ValesPorEntregar(sucursalId))
            End Function)

        'Si la caja acepta gastos.
        app.MapGet("/api/caja/{cajaId}/acepta-gastos",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaAceptaGastos(cajaId)})
            End Function)

        'Movimiento/Gasto manual en el turno. Si trae un concepto de gastos (o es prenomina / tipo GASTO),
        'se valida con el submodulo GASTOS; si no, con el de movimientos. A nombre del usuario de la sesion.
        app.MapPost("/api/caja/movimiento-manual",
            Function(req As RegistrarMovimientoManualRequestDTO) As IResult
                Dim submodulo As String = If(req IsNot Nothing AndAlso
                                             ((req.ConceptoGastoId.HasValue AndAlso req.ConceptoGastoId.Value > 0) OrElse
                                              (req.PrenominaId.GetValueOrDefault() > 0 OrElse
                                               String.Equals(req.TipoMovimiento, "GASTO", StringComparison.OrdinalIgnoreCase))),
                                              "GASTOS", "MOVIMIENTOS")
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, req?.CajaSesionId,
                                                                        submodulo, "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Dim denegadoUsuario As IResult = ValidarUsuarioDeLaSesion(req.UsuarioId)
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Dim id = CajaPos.RegistrarMovimientoManual(req.CajaSesionId, req.TipoMovimiento, req.Naturaleza,
                                                               req.Importe, req.Concepto, req.UsuarioId, req.ConceptoGastoId,
                                                               req.Ficha, req.EmpleadoId, req.Descuentos, req.ValePrestamoId, req.Contingencia,
                                                               req.RecibeNombre, req.RepositorioDestinoId,
                                                               req.FichaCruce, req.ProyectoId, req.FichaProyecto, req.Ampliacion,
                                                               req.PrenominaId)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Nominas pendientes de pagarse con efectivo del turno.
        app.MapGet("/api/caja/sesion/{cajaSesionId}/nominas-por-pagar",
            Function(cajaSesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, cajaSesionId, "GASTOS",
                                                                        "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(NominaPrenominaPos.NominasPorPagarDeSesion(cajaSesionId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Acreedor del turno (id + nombre; 0 y vacio si no hay).
        app.MapGet("/api/caja/sesion/{cajaSesionId}/acreedor",
            Function(cajaSesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, cajaSesionId, "MOVIMIENTOS",
                                                                        "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Dim acreedor = CajaPos.ObtenerAcreedorDeSesion(cajaSesionId)
                Return Results.Ok(If(acreedor.HasValue, New With {.proveedorId = acreedor.Value.Item1, .nombre = acreedor.Value.Item2}, New With {.proveedorId = 0, .nombre = ""}))
            End Function)

        'Retiro al acreedor.
        app.MapPost("/api/caja/retiro-acreedor",
            Function(req As RegistrarMovimientoManualRequestDTO) As IResult
                'Retirar al acreedor = salida de efectivo: va en el submodulo de movimientos de la caja.
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, req?.CajaSesionId,
                                                                        "MOVIMIENTOS", "posCajaMovimiento", "posCajaMovimiento")
                If denegado IsNot Nothing Then Return denegado
                Dim denegadoUsuario As IResult = ValidarUsuarioDeLaSesion(req.UsuarioId)
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Dim id = CajaPos.RegistrarRetiroAlAcreedor(req.CajaSesionId, req.Importe, req.UsuarioId, req.Ficha)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Movimientos manuales del turno.
        app.MapGet("/api/caja/sesion/{cajaSesionId}/movimientos-manuales",
            Function(cajaSesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, cajaSesionId, "MOVIMIENTOS",
                                                                        "posCajaMovimiento", "posCajaMovimiento", "posCajaMovimientoCancelar")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerMovimientosManualesTurno(cajaSesionId)))
            End Function)

        app.MapPost("/api/caja/movimiento-manual/cancelar",
            Function(req As CancelarMovimientoCajaRequestDTO) As IResult
                'Cancelar = deshacer un movimiento manual de caja; responde donde quedo el dinero.
                Dim denegado As IResult = PermisosApi.DenegadoSalvoCaja(0, req?.CajaSesionId,
                                                                        "MOVIMIENTOS", "posCajaMovimiento", "posCajaMovimiento", "posCajaMovimientoCancelar")
                If denegado IsNot Nothing Then Return denegado
                Dim denegadoUsuario As IResult = ValidarUsuarioDeLaSesion(If(req?.UsuarioId, 0))
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Dim id = CajaPos.CancelarMovimientoManual(req.MovimientoId, req.CajaSesionId, req.UsuarioId, req.Motivo, req.Ficha)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id, .Mensaje = TesoreriaPos.DondeQuedoElDineroMovimientoCaja(req.MovimientoId)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Si la caja cobra.
        app.MapGet("/api/caja/{cajaId}/cobra",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaCobra(cajaId)})
            End Function)

        'Si la caja vende a credito.
        app.MapGet("/api/caja/{cajaId}/vende-a-credito",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaVendeACredito(cajaId)})
            End Function)

        'Si la caja muestra el reorden.
        app.MapGet("/api/caja/{cajaId}/muestra-reorden",
            Function(cajaId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerCajaMuestraReorden(cajaId)})
            End Function)

        'Si exige autorizacion para cambio de precio.
        app.MapGet("/api/caja/exige-autorizacion-cambio-precio",
            Function(cajaId As Integer?) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ExigeAutorizacionCambioPrecio(cajaId)})
            End Function)

        'Sucursal lista para operar. Devuelve el texto con lo que falta (null si esta lista).
        app.MapGet("/api/caja/validar-sucursal-lista-para-operar",
            Function(sucursalId As Integer) As IResult
                Dim falta As String = CajaPos.ValidarSucursalListaParaOperar(sucursalId)
                If falta IsNot Nothing Then
                    'se registra el bloqueo con la sucursal pedida, la de la sesion y el usuario.
                    Try
                        Bitacora.RegistrarBitacora("POS_BLOQUEADO", "cat_cajas", sucursalId,
                            "La caja no pudo operar: sucursal pedida " & sucursalId & ", sucursal de la sesion " & Sesion.SucursalPrincipalID &
                            " (usuario " & Sesion.UsuarioActualID & "). " & falta.Replace(Environment.NewLine, " "))
                    Catch
                        'el registro es secundario - el bloqueo se informa igual
                    End Try
                End If
                Return Results.Ok(New With {.mensaje = falta})
            End Function)

        'Error ya manejado del navegador - se registra en bitacora.
        app.MapPost("/api/sistema/error-cliente",
            Function(req As ErrorClienteDTO) As IResult
                If req Is Nothing Then Return Results.BadRequest()
                Bitacora.RegistrarBitacora("ERROR_CLIENTE", "cliente", 0, Left("[" & req.Version & " " & req.Equipo & "] " & req.Pantalla & ": " & req.Detalle, 3900))
                Return Results.Ok()
            End Function)

        'Cada equipo avisa de su caida de conexion y se registra.
        app.MapPost("/api/sistema/caida-cliente",
            Function(req As CaidaConexionDTO) As IResult
                If req Is Nothing Then Return Results.BadRequest()
                CaidasConexionPos.Registrar(req)
                Return Results.Ok()
            End Function)

        'Caidas de conexion para Sistemas > Monitoreo (7 dias si no viene).
        app.MapGet("/api/sistema/caidas-cliente",
            Function(dias As Integer?) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("sisModulos")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(CaidasConexionPos.Listar(If(dias, 7)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Si la sucursal permite cobranza desde Caja.
        app.MapGet("/api/caja/sucursal-permite-cobranza-caja",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.SucursalPermiteCobranzaCaja(sucursalId)})
            End Function)

        'Si la sucursal permite registrar pago a proveedores desde Caja.
        app.MapGet("/api/caja/sucursal-permite-pago-proveedores-caja",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.SucursalPermitePagoProveedoresCaja(sucursalId)})
            End Function)

        'Recordatorio de retiro de efectivo segun el tope de la caja. Excede = supera el monto; Restrictivo = ademas bloquea.
        app.MapGet("/api/caja/evaluar-recordatorio-retiro",
            Function(cajaId As Integer?, cajaSesionId As Long) As IResult
                Dim recordatorio = CajaPos.EvaluarRecordatorioRetiro(cajaId, cajaSesionId)
                Return Results.Ok(New RecordatorioRetiroDTO With {.Excede = recordatorio.Item1, .Restrictivo = recordatorio.Item2, .Mensaje = recordatorio.Item3})
            End Function)

        'Cajas de la sucursal con sus banderas.
        app.MapGet("/api/caja/cajas-sucursal",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(CajaPos.ObtenerCajasSucursal(sucursalId).
                    Select(Function(c) New CajaResumenDTO With {.Id = c.Item1, .Codigo = c.Item2, .Descripcion = c.Item3,
                           .AceptaCobranzaCxC = c.Item4, .AceptaDevoluciones = c.Item5, .AceptaGastos = c.Item6,
                           .AceptaPagoProveedores = c.Item7, .AceptaMermas = c.Rest.Item1, .AceptaPrecioMargen = c.Rest.Item2,
                           .PideSurtidor = c.Rest.Item3, .AceptaPrecios = c.Rest.Item4, .AceptaCompras = c.Rest.Item5,
                           .CompraTipo = c.Rest.Item6, .MuestraExistencia = c.Rest.Item7}).
                    ToList())
            End Function)

        'Si el usuario es supervisor de caja en la sucursal.
        app.MapGet("/api/caja/es-supervisor",
            Function(usuarioId As Integer, sucursalId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.EsSupervisorCaja(usuarioId, sucursalId)})
            End Function)

        'Si el usuario opera la operacion en kiosco.
        app.MapGet("/api/caja/opera-en-kiosco",
            Function(usuarioId As Integer, operacion As String) As IResult
                Return Results.Ok(New With {.valor = CajaPos.UsuarioOperaEnKiosco(usuarioId, operacion)})
            End Function)

        'Sesiones abiertas dentro de la sucursal.
        app.MapGet("/api/caja/sesiones-abiertas",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(CajaPos.ObtenerSesionesAbiertas(sucursalId))
            End Function)

        'Cajas para el punto de venta. grupos (opcional): los grupos separados por coma.
        app.MapGet("/api/caja/cajas-para-punto-venta",
            Function(sucursalId As Integer, grupos As String) As IResult
                Return Results.Ok(CajaPos.ObtenerCajasParaPuntoVenta(sucursalId, grupos))
            End Function)

        'Por que no hay cajas para operar en la sucursal.
        app.MapGet("/api/caja/por-que-sin-cajas",
            Function(sucursalId As Integer, grupos As String) As IResult
                Return Results.Ok(New StringResponseDTO With {.Valor = CajaPos.ExplicarSinCajas(sucursalId, grupos)})
            End Function)

        'Cajeros de la sucursal.
        app.MapGet("/api/caja/cajeros-sucursal",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(CajaPos.ObtenerCajerosSucursal(sucursalId).
                    Select(Function(c) New CajeroResumenDTO With {.Id = c.Item1, .Nombre = c.Item2}).
                    ToList())
            End Function)

        'Sesion abierta del usuario en cualquier sucursal y equipo.
        app.MapGet("/api/caja/sesion-abierta-cualquier-lado",
            Function(usuarioId As Integer) As IResult
                ' The cash supervisor of the branch checks each cashier before opening a till for them.
                If Not CajaPos.EsSupervisorCaja(Sesion.UsuarioActualID, Sesion.SucursalPrincipalID) Then usuarioId = UsuarioQuePuedeConsultar(usuarioId)
                Return Results.Ok(CajaPos.ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioId))
            End Function)

        'Auditar la diferencia de corte con el efectivo contado.
        app.MapPost("/api/caja/{cajaSesionId}/auditar",
            Function(cajaSesionId As Long, req As AuditarCorteRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posArqueoCaja")
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el efectivo contado."})
                Try
                    Dim diferencia = CajaPos.AuditarCorteAutomatico(cajaSesionId, Sesion.UsuarioActualID,
                                                                     req.EfectivoContado, req.Observaciones)
                    Return Results.Ok(New AuditarCorteResultadoDTO With {.Diferencia = diferencia})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Auto-cierre: cierra los turnos pendientes de auto-cierre y reporta los cerrados y los errores.
        app.MapPost("/api/caja/auto-cierre/ejecutar",
            Function() As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Dim cerradas As New List(Of Long)
                Dim errores As New List(Of String)
                For Each sesionId In CajaPos.ObtenerSesionesParaAutoCierre()
                    Try
                        CajaPos.CerrarCajaAutomatica(sesionId)
                        cerradas.Add(sesionId)
                    Catch ex As Exception
                        errores.Add("Turno " & sesionId & ": " & ex.Message)
                    End Try
                Next
                Return Results.Ok(New AutoCierreResultadoDTO With {.Cerradas = cerradas.Count, .Sesiones = cerradas, .Errores = errores})
            End Function)

        'Abre (inicia) un turno con fondo inicial.
        app.MapPost("/api/caja/abrir",
            Function(req As AbrirCajaRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCaja")
                If denegado IsNot Nothing Then Return denegado
                ' El supervisor abre la caja a nombre del cajero que elige (CajaAperturaForm).
                Dim supervisa As Boolean = Sesion.EsSuperAdmin OrElse Sesion.EsAdministradorPerfil OrElse Sesion.TienePermiso("autorizaSupervisor")
                Dim denegadoUsuario As IResult = If(supervisa, Nothing, ValidarUsuarioDeLaSesion(req.UsuarioId))
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Dim id = CajaPos.AbrirCaja(req.SucursalId, req.UsuarioId, req.FondoInicial, req.Observaciones,
                                               req.CajaId, req.Ficha, req.Automatica, req.Contingencia)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Politica de cajas: leer y guardar en el mismo recurso.
        app.MapGet("/api/caja/politica",
            Function() As IResult
                Return Results.Ok(PuenteOperativoPos.ObtenerPolitica())
            End Function)

        app.MapPost("/api/caja/politica",
            Function(req As PoliticaCajaDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("sisPoliticaCaja")
                If denegado IsNot Nothing Then Return denegado
                PuenteOperativoPos.GuardarPolitica(req)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Politica guardada."})
            End Function)

        'Que falta para poder enlazar.
        app.MapGet("/api/caja/enlace-falta",
            Function() As IResult
                Return Results.Ok(New With {.valor = PuenteOperativoPos.FaltaParaEnlazar()})
            End Function)

        'Si el usuario es perfil de caja.
        app.MapGet("/api/caja/es-perfil-de-caja",
            Function(usuarioId As Integer) As IResult
                Return Results.Ok(New With {.valor = CajaPos.EsPerfilDeCaja(usuarioId)})
            End Function)

        'Codigo de la moneda de la caja.
        app.MapGet("/api/caja/moneda-codigo",
            Function(cajaId As Integer?) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerMonedaCodigoDeCaja(cajaId)})
            End Function)

        'Id de la moneda predeterminada del sistema.
        app.MapGet("/api/caja/moneda-predeterminada-id",
            Function() As IResult
                Return Results.Ok(New IdResponseDTO With {.Id = CajaPos.ObtenerMonedaPredeterminadaId()})
            End Function)

        'Totales por forma de pago del turno. Si el usuario no puede ver el esperado, el efectivo va en -1.
        app.MapGet("/api/caja/sesion/{sesionId}/formas-pago",
            Function(sesionId As Long) As IResult
                Dim formasPago = CajaPos.VentasPorFormaPago(sesionId)
                If Not CajaPos.PuedeVerEsperado(sesionId, Sesion.UsuarioActualID) Then
                    For Each fp As VentaFormaPagoDTO In formasPago.Where(Function(x) String.Equals(x.Codigo, "EFE", StringComparison.OrdinalIgnoreCase))
                        fp.Total = -1 'sin permiso - el front lo muestra como sin validar
                    Next
                End If
                Return Results.Ok(formasPago)
            End Function)

        'Efectivo esperado en el cajon del turno. Si el usuario no puede ver el esperado, el valor viaja vacio y oculto.
        app.MapGet("/api/caja/sesion/{sesionId}/efectivo-esperado",
            Function(sesionId As Long) As IResult
                If Not CajaPos.PuedeVerEsperado(sesionId, Sesion.UsuarioActualID) Then
                    Return Results.Ok(New With {.valor = CType(Nothing, Decimal?), .oculto = True})
                End If
                Return Results.Ok(New With {.valor = CType(CajaPos.CalcularEfectivoEsperado(sesionId), Decimal?), .oculto = False})
            End Function)

        'Equipo del turno.
        app.MapGet("/api/caja/sesion/{sesionId}/equipo",
            Function(sesionId As Long) As IResult
                Try
                    Return Results.Ok(CajaPos.ObtenerEquipoDelTurno(sesionId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Pasa el turno a este equipo.
        app.MapPost("/api/caja/sesion/{sesionId}/pasar-a-este-equipo",
            Function(sesionId As Long, req As PasarTurnoEquipoRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posVenta")
                If denegado IsNot Nothing Then Return denegado
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan los datos."})
                Dim denegadoUsuario As IResult = ValidarUsuarioDeLaSesion(req.UsuarioId)
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Return Results.Ok(CajaPos.PasarTurnoAEsteEquipo(sesionId, req.UsuarioId, req.Ficha))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Usuario que abrio el turno.
        app.MapGet("/api/caja/sesion/{sesionId}/usuario-apertura",
            Function(sesionId As Long) As IResult
                Return Results.Ok(New With {.valor = CajaPos.ObtenerUsuarioAperturaSesion(sesionId)})
            End Function)

        'Cierra el turno de caja con el efectivo contado y sus denominaciones.
        'Cierre desde supervision: exige ademas el permiso de supervision de turnos.
        app.MapPost("/api/caja/cerrar",
            Function(req As CerrarCajaRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCaja")
                If denegado IsNot Nothing Then Return denegado
                Dim denegadoUsuario As IResult = ValidarUsuarioDeLaSesion(req.UsuarioId)
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                If req.DesdeSupervision Then
                    Dim denegadoSup As IResult = PermisosApi.Denegado("posCerrarTurnoSupervision")
                    If denegadoSup IsNot Nothing Then Return denegadoSup
                End If
                Try
                    Dim id = CajaPos.CerrarCaja(req.CajaSesionId, req.UsuarioId, req.EfectivoContado,
                                                 req.Observaciones, req.Denominaciones, req.FichaCajaAjena,
                                                 req.FichaDiferencia, False, req.DesdeSupervision, req.FichaCierre, req.Contingencia)
                    Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Lista de turnos abiertos.
        app.MapGet("/api/caja/turnos-abiertos",
            Function() As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posTurnosAbiertos")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(CajaPos.ObtenerTurnosAbiertos())
            End Function)

        'Catalogo completo de cajas.
        app.MapGet("/api/caja/catalogo",
            Function() As IResult
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerCajasCatalogo()))
            End Function)

        'Almacenes de la sucursal.
        app.MapGet("/api/caja/almacenes-por-sucursal",
            Function(sucursalId As Integer) As IResult
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerAlmacenesPorSucursal(sucursalId)))
            End Function)

        'Cortes de caja del rango de fecha.
        app.MapGet("/api/caja/cortes",
            Function(sucursalId As Integer, desde As Date, hasta As Date) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCortesCaja")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerCortesCaja(sucursalId, desde, hasta)))
            End Function)

        'Detalle del corte. Solo el propio cajero (turno cerrado suyo), o quien tiene permiso de cortes.
        app.MapGet("/api/caja/cortes/{sesionId}/detalle",
            Function(sesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCortesCaja")
                If denegado IsNot Nothing AndAlso Not CorteDetallePos.EsTurnoCerradoDelUsuario(sesionId, Sesion.UsuarioActualID) Then
                    Return denegado
                End If
                Try
                    Return Results.Ok(CorteDetallePos.Obtener(sesionId))
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Hoja del corte del turno para imprimir.
        app.MapGet("/api/caja/cortes/{sesionId}/hoja",
            Function(sesionId As Long) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCortesCaja")
                If denegado IsNot Nothing AndAlso Not CorteDetallePos.EsTurnoCerradoDelUsuario(sesionId, Sesion.UsuarioActualID) Then
                    Return denegado
                End If
                Try
                    Return Results.Ok(CorteDetallePos.ObtenerHoja(sesionId))
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        'Movimientos de un turno.
        app.MapGet("/api/caja/sesion/{sesionId}/movimientos",
            Function(sesionId As Long) As IResult
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerMovimientosSesionCaja(sesionId)))
            End Function)

        'Movimientos en el rango de fecha y filtros.
        app.MapGet("/api/caja/movimientos",
            Function(sucursalId As Integer?, tipo As String, naturaleza As String, desde As Date, hasta As Date, cajaId As Integer?) As IResult
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerMovimientosCaja(sucursalId, tipo, naturaleza, desde, hasta, cajaId)))
            End Function)

        'Resumen de movimientos del turno.
        app.MapGet("/api/caja/sesion/{sesionId}/resumen-movimientos",
            Function(sesionId As Long) As IResult
                Return Results.Ok(DataTableJson.AJson(CajaPos.ObtenerResumenMovimientosSesionCaja(sesionId)))
            End Function)

        'Hora de auto-cierre en texto -> TimeSpan (Nothing si viene vacia o no se entiende).
        Dim HoraAutoCierreParser = Function(texto As String) As TimeSpan?
                                       Dim hora As TimeSpan
                                       If Not String.IsNullOrWhiteSpace(texto) AndAlso TimeSpan.TryParse(texto.Trim(), hora) Then
                                           Return hora
                                       End If
                                       Return Nothing
                                   End Function

        'Alta/Modificacion de una caja.
        app.MapPost("/api/caja/guardar",
            Function(req As GuardarCajaRequestDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posCajas")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim res = CajaPos.GuardarCaja(req.Id, req.SucursalId, req.Codigo, req.Descripcion, req.MonedaId,
                                          req.EfectivoPermitido, req.EfectivoMinimo, req.Activo,
                                          req.AceptaCobranzaCxC, req.AceptaDevoluciones, req.AceptaGastos,
                                          req.AceptaPagoProveedores, req.AlmacenId, req.UsaBascula,
                                          req.Cobra, req.VendeACredito, req.ExigeAutorizacionCambioPrecio,
                                          req.RecordatorioRetiroActivo, req.RecordatorioRetiroMonto,
                                          req.RecordatorioRetiroRestrictivo, req.PagareBeneficiario, req.Grupo, req.ImpresoraTickets,
                                          req.ModoRapido, req.SoloEfectivo, req.AutoApertura, req.AutoCierre,
                                          HoraAutoCierreParser(req.HoraAutoCierre), req.FondoFijo, req.AnchoTicket, req.ModoKiosco,
                                          req.Modulo, req.MuestraReorden, req.ExigeCancelarMovimiento,
                                          req.ModoTickets, req.EquipoTurno, req.AceptaMermas, req.AceptaPrecioMargen, req.PideSurtidor,
                                          req.AceptaPrecios, req.AceptaCompras, req.CompraTipo, req.MuestraExistencia, req.MuestraEsperadoCierre,
                                          req.FormatoFactura)
                    Return Results.Ok(New GuardarCajaResponseDTO With {.Id = res.Item1, .Duplicado = res.Item2})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
