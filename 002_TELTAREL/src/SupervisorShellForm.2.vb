' Builds the supervisor's touch desktop: four sections of buttons (cash and money, tickets,
' inventory and purchases, catalog), each with a label, a permission flag, an action and a
' description. Every button handed to Agregar is gated by session permissions, so both the
' enabling flags and the dialogs depend on Sesion being loaded before the form is constructed.
' Most actions open a modal dialog owned by this form and dispose it when it closes. The
' open-shift lookup is shared: the status label, AbrirCaja, AbrirCompras and CerrarCaja all ask
' the API for the current user's open session at the main branch.
Imports TELTAREL.Core.Dto

Public Class SupervisorShellForm
    Inherits EscritorioTouchBase

    ''' <summary>
    ''' Construir runs before the theme is applied, so the theme pass happens once the sections and
    ''' buttons already exist.
    ''' </summary>
    Public Sub New()
        MyBase.New("Supervisor de cajas")
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Overrides the base hook to refresh the shift status label from a fresh API query on every
    ''' call.
    ''' </summary>
    Protected Overrides Sub DespuesDeUnaAccion()
        Try
            Dim caja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            lblEstado.Text = If(caja Is Nothing, "Sin caja abierta", "Caja abierta")
            lblEstado.ForeColor = If(caja Is Nothing, Color.FromArgb(186, 202, 226), Color.FromArgb(110, 231, 183))
        Catch
            lblEstado.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Registers every section and button in display order, and calls Armar at the very end once
    ''' all of them have been added.
    ''' </summary>
    Private Sub Construir()
        ' Shorthand used for most permission checks below; the Tickets button calls
        ' Sesion.TienePermiso directly to the same effect.
        Dim TienePermiso = Function(permiso As String) Sesion.TienePermiso(permiso)

        ' Generic movement permission grants both merma flags: with invMerma false and
        ' invMovimiento true, tieneMerma and tieneMermaInversa are both True.
        Dim tieneMerma = TienePermiso("invMerma") OrElse TienePermiso("invMovimiento")
        Dim tieneMermaInversa = TienePermiso("invMermaInversa") OrElse TienePermiso("invMovimiento")
        Dim tieneTraspaso = TienePermiso("invTraspasoAlmacen")


        ' ==== Caja y dinero ====
        Dim caja = NuevaSeccion("Caja y dinero", TemaVisual.Acento)
        caja.Columnas = 3

        Agregar(caja, "Abrir caja",
            TienePermiso("posCaja"),
            AddressOf AbrirCaja,
            "Abre tu turno; el fondo sale de tu repositorio")

        Agregar(caja, "Pago proveedor",
            TienePermiso("posCajaPagoProveedores"),
            AddressOf AbrirPagoProveedores,
            "Pago a proveedores desde tu caja")

        Agregar(caja, "Cobros CxC",
            TienePermiso("posCajaCobros"),
            AddressOf AbrirCobros,
            "Cobrar cuentas por cobrar")

        Agregar(caja, "Cobros de clientes",
            TienePermiso("cxcEstadoCuenta"),
            Sub()
                Using frm As New EstadoCuentaClienteForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Estado de cuenta del cliente: ver, reimprimir y cancelar cobros y cargos de cualquier caja")

        Agregar(caja, "Pagos a proveedores",
            TienePermiso("cxpEstadoCuenta"),
            Sub()
                Using frm As New EstadoCuentaProveedorForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Estado de cuenta del proveedor: ver y cancelar pagos y cargos")

        Agregar(caja, "Gastos",
            TienePermiso("gtoConsulta"),
            Sub()
                Using frm As New ConsultaGastosForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Gastos de cualquier caja: ver y cancelar")

        Agregar(caja, "Devol. a proveedor",
            TienePermiso("cxpDevoluciones"),
            Sub()
                Using frm As New GestorDevolucionesCompraForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Devoluciones a proveedor: ver y cancelar")

        ' Uses the same three-permission condition as the "Mi libro diario" button right after it.
        AgregarPendientesDeRecibir(caja,
            TienePermiso("posCajaMovimiento") _
            OrElse TienePermiso("posCajaMovimientosConsulta") _
            OrElse TienePermiso("cxcCobranza"))

        Agregar(caja, "Mi libro diario",
            TienePermiso("posCajaMovimiento") _
            OrElse TienePermiso("posCajaMovimientosConsulta") _
            OrElse TienePermiso("cxcCobranza"),
            AddressOf MiLibro,
            "Cada movimiento que llegó a mi repositorio, con su saldo; filtros por fecha, tipo, importe y texto")

        Agregar(caja, "Retiros y gastos",
            TienePermiso("posCajaMovimiento") _
            OrElse TienePermiso("posCajaMovimientosConsulta"),
            AddressOf DepositoRetiro,
            "Movimientos de las cajas y los míos; retirar y gastar de mi repositorio")

        Agregar(caja, "Cortes",
            TienePermiso("posCortesCaja"),
            Sub()
                Using frm As New CortesTouchForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Reimprimir y ver los cortes de caja")

        ' Enabled with either permission, because CerrarCaja falls back to the open-turns list
        ' when the user has no shift of their own.
        Agregar(caja, "Cerrar caja",
            TienePermiso("posCaja") _
            OrElse TienePermiso("posTurnosAbiertos"),
            AddressOf CerrarCaja,
            "Corte y cierre de tu turno; sin turno propio, el de cualquier caja abierta")

        ' El calendario de pagos: confirmar o reprogramar lo programado para hoy.
        Agregar(caja, "Calendario de pagos",
            TienePermiso("tesPagosDelDia"),
            Sub()
                Using frm As New PagosDelDiaForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Lo programado para hoy (nómina, pagos, proveedores): confirmar o reprogramar")

        Agregar(caja, "Autorizaciones",
            TienePermiso("autorizaSupervisor"),
            Sub()
                Using frm As New SolicitudesAutorizacionForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Lo que piden las cajeras; llega solo, como aviso morado arriba")

        Agregar(caja, "Cambiar banco de un cobro",
            TienePermiso("tesReasignarCuentaPago"),
            Sub()
                Using frm As New ReasignarCuentaPagoForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "La cajera cobró en Multiva y marcó Banamex (o al revés): mover el cobro al banco correcto")

        ' ==== Tickets ====
        Dim tickets = NuevaSeccion("Tickets", TemaVisual.Secundario)


        Agregar(tickets, "Tickets",
            Sesion.TienePermiso("posConsultaVentas") OrElse Sesion.TienePermiso("posVentaCancelar") OrElse Sesion.TienePermiso("fisFacturarCapturados"),
            AddressOf AbrirTickets,
            "Reimprimir, cancelar y facturar tickets de cualquier caja")
        Agregar(tickets, "Devolución", TienePermiso("posDevoluciones"),
            Sub()
                Using frm As New GestorDevolucionesForm(esSupervisor:=True)
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Devolución de venta")

        ' ==== Inventario y compras ====
        Dim invCompras = NuevaSeccion("Inventario y compras", Color.FromArgb(230, 126, 34))

        invCompras.Columnas = 3

        Agregar(invCompras, "Compras", TienePermiso("cxpCompra"),
            AddressOf AbrirCompras,
            "Registrar una compra")

        Agregar(invCompras, "Pedir a hermana", TienePermiso("cxpPedidoHermana"),
            Sub()
                Using frm As New PedidoHermanaForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Pedido a una empresa hermana")

        Agregar(invCompras, "Corregir costos", TienePermiso("invAjusteCosto"),
            Sub()
                Using frm As New CorregirCostosCompraTactilForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Corregir el costo de una compra")
        ' The three derived flags are computed once and shared by the button title, its enabling
        ' condition and the opening call, so all three stay consistent.
        Agregar(invCompras, InventariosCajaForm.Titulo(tieneMerma, tieneMermaInversa, tieneTraspaso),
                tieneMerma OrElse tieneMermaInversa OrElse tieneTraspaso,
                Sub() InventariosCajaForm.Abrir(Me, tieneMerma, tieneMermaInversa, tieneTraspaso),
                "Merma, ajuste de sobrantes y traspaso")

        Agregar(invCompras, "Producir", TienePermiso("proProducirTactil"),
            Sub()
                Using frm As New ProduccionTactilForm(esSupervisor:=True)
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Órdenes de producción")

        ' Existencias en todo el grupo, desde el pañol.
        Agregar(invCompras, "Existencias", TienePermiso("invExistenciasGrupo"),
            Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Me),
            "Existencias en sucursales y empresas hermanas")

        ' Los movimientos que la cajera (o el supervisor) fue cargando o
        ' autorizó; el propio supervisor puede cancelar los suyos.
        Agregar(invCompras, "Mis movimientos", TienePermiso("invMisMovimientos"),
            Sub()
                Using frm As New MisMovimientosForm()
                    frm.ShowDialog(Me)
                End Using
            End Sub,
            "Lo que registraste; cancela lo tuyo")

        ' ==== Catálogo ====
        Dim catalogo = NuevaSeccion("Catálogo", TemaVisual.Primario)

        Agregar(catalogo, "Artículos", TienePermiso("posArticulos"),
            AddressOf AbrirArticulos,
            "Panel de artículos")
        Agregar(catalogo, "Precios", TienePermiso("posArticulos"),
            AddressOf AbrirPrecios,
            "Cambiar los precios de un artículo")
        Agregar(catalogo, "Catálogo general", TienePermiso("posCatalogoGeneral"),
            Sub() AbrirMaximizado(New CatalogoGeneralForm()),
            "Artículos con costos y existencias")
        Agregar(catalogo, "Proveedores", TienePermiso("posCatalogoProveedores"),
            Sub() AbrirMaximizado(New CatalogoProveedoresForm()),
            "Panel de proveedores")
        Agregar(catalogo, "Clientes", TienePermiso("posCatalogoClientes"),
            Sub() AbrirMaximizado(New CatalogoClientesForm()),
            "Panel de clientes")
        Agregar(catalogo, "Validar en el SAT", TienePermiso("posClientes"),
            Sub() AbrirMaximizado(New ValidarClientesSatForm()),
            "Validar RFC y datos fiscales de los clientes")


        ' El supervisor imprime (tickets, compras, gastos) y trabaja con ventas.
        AgregarCuentaComun(TienePermiso("impresoraConfig") OrElse TienePermiso("posCaja"))

        Armar("Supervisor de cajas")
    End Sub

    ''' <summary>
    ''' Returns the user's open cash session, or Nothing either when there is none or when the
    ''' lookup fails; in the failure case a warning is shown first, so callers cannot tell the two
    ''' apart.
    ''' </summary>
    Private Function TurnoPropio() As CajaSesionDTO
        Try
            Return ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el turno de la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End Try
    End Function

    Private Sub AbrirCaja()
        ' Blocks a second shift for the same user; the lookup failing also yields Nothing here, so
        ' the opening form still appears after the warning.
        If TurnoPropio() IsNot Nothing Then
            MessageBox.Show("Ya tienes una caja abierta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using frm As New CajaAperturaForm()
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPagoProveedores()
        ' Uses the lookup meant for supplier payments and passes its result to the form unchanged.
        Dim caja = ClienteApi.ObtenerSesionAbiertaParaPagoProveedores(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using frm As New PagoProveedorCajaForm(caja)
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirCobros()
        ' Same pattern as AbrirPagoProveedores, using the collections-specific session lookup.
        Dim caja = ClienteApi.ObtenerSesionAbiertaParaCobranza(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using frm As New CobrosForm(caja)
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirTickets()
        ' Facturar, reimprimir y cancelar tickets de cualquier caja
        Using frm As New FacturarTicketForm(verTodos:=True)
            frm.ShowDialog(Me)
        End Using
    End Sub


    Private Sub AbrirArticulos()
        Using frm As New ArticulosForm()
            TemaVisual.AplicarTema(frm)
            frm.WindowState = FormWindowState.Maximized
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Takes ownership of the passed form and disposes it on close, so callers must hand in a fresh
    ''' instance each time, as the catalog buttons do.
    ''' </summary>
    Private Sub AbrirMaximizado(frm As Form)
        Using frm
            TemaVisual.AplicarTema(frm)
            frm.WindowState = FormWindowState.Maximized
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPrecios()
        Dim id As Integer
        Using buscar As New BuscarArticuloForm()
            ' Cancelling the search or returning an id of zero or less ends the action without
            ' opening the price form; OrElse skips the id check on cancel.
            If buscar.ShowDialog(Me) <> DialogResult.OK OrElse buscar.SelectedArticuloId <= 0 Then
                Return
            End If
            ' The id is copied out before the search form is disposed, so the price form can open
            ' after it.
            id = buscar.SelectedArticuloId
        End Using
        Using frm As New PreciosArticuloCajaForm(id, Sesion.SucursalPrincipalID)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Decides whether the purchase is tied to the user's own register or is a standalone purchase
    ''' with a fixed default type.
    ''' </summary>
    Private Sub AbrirCompras()
        Dim miCaja = TurnoPropio()

        Dim miSesion As CajaResumenDTO = Nothing
        Try
            ' A session without a register id skips the branch lookup and leaves miSesion as
            ' Nothing.
            If miCaja IsNot Nothing AndAlso miCaja.CajaId.HasValue Then
                miSesion = ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).
                    FirstOrDefault(Function(c) c.Id = miCaja.CajaId.Value)
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' A failure reading the branch registers aborts the purchase entirely, unlike a
            ' failure in TurnoPropio, which continues with no session.
            Return
        End Try

        ' Short-circuit keeps AceptaCompras from being read on Nothing; aceptaCompras can only be
        ' True when miCaja was found, which makes miCaja.Id below safe to read.
        Dim aceptaCompras = Not miSesion Is Nothing AndAlso miSesion.AceptaCompras
        ' Example: no open shift gives miSesion Nothing, so compraTipo is "CE0104" and the form
        ' gets a null session id; a register that accepts purchases supplies its own CompraTipo
        ' and the session id.
        Dim compraTipo As String = If(aceptaCompras, miSesion.CompraTipo, "CE0104")

        Using frm As New CompraTactilForm(
            If(aceptaCompras, miCaja.Id, New Nullable(Of Long)),
            compraTipo,
            verCostos:=Sesion.TienePermiso("posArticulos"))
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub DepositoRetiro()
        ' Passes True to the repository form, while MiSaldo opens the same form with False.
        Using frm As New RepositorioPropioForm(True)

            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the ledger of the money repository assigned to the user, but only when the API reports
    ''' that one exists.
    ''' </summary>
    Private Sub MiLibro()
        Dim repo As RepositorioPropioDTO = Nothing
        Try
            repo = ClienteApi.ObtenerMiRepositorio()
        Catch ex As Exception
            MessageBox.Show("No se pudo leer tu repositorio: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' A missing result and Existe = False are treated the same, with an information message
        ' instead of the ledger.
        If repo Is Nothing OrElse Not repo.Existe Then
            MessageBox.Show("No tienes un repositorio de dinero a tu cargo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using frm As New LibroRepositorioForm(repo.Id, repo.Nombre)

            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MiSaldo()
        Using frm As New RepositorioPropioForm(False)

            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Closes the user's own shift, or with no own shift routes to the open-turns list when the
    ''' extra permission allows it.
    ''' </summary>
    Private Sub CerrarCaja()
        Dim caja = TurnoPropio()

        ' A failed lookup in TurnoPropio also lands here after its warning, so the user may still
        ' be offered the open-turns list.
        If caja Is Nothing Then
            If Sesion.TienePermiso("posTurnosAbiertos") Then
                Using frm As New TurnosAbiertosForm()
                    frm.ShowDialog(Me)
                End Using
            Else
                MessageBox.Show("No tienes una caja abierta, y no tienes el permiso Turnos abiertos para cerrar la de otra persona.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        Using frm As New CajaCierreForm(caja)

            ' The confirmation is shown only when the close form returns OK; any other result
            ' closes silently.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                MessageBox.Show("Caja cerrada correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

End Class
