Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

    Private Sub Construir()
        ' ----- Columna izquierda: carrito de líneas -----
        panelLineas.SetBounds(10, 10, 260, 1365)
        ' Anchored top and bottom, it grows with the form's height. Its bottom (10 + 1365) matches
        ' the products panel and the grid.
        panelLineas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        panelLineas.AutoScroll = True
        panelLineas.FlowDirection = FlowDirection.LeftToRight
        panelLineas.WrapContents = True
        panelLineas.BorderStyle = BorderStyle.FixedSingle
        Controls.Add(panelLineas)

        ' Botones de acciones poco usadas: ocultos, se muestran al activar su permiso.
        ' Fila 2
        ConfigurarBotonCuadrado(btnDepositoRetiro, "Depositos / Retiros", ColumnaBoton(1), FilaBoton2)
        btnDepositoRetiro.BackColor = Color.FromArgb(39, 174, 96)
        btnDepositoRetiro.ForeColor = Color.White
        ' A shift that grants MOVIMIENTOS shows the button even without the posCajaMovimiento
        ' permission.
        btnDepositoRetiro.Visible = Sesion.TienePermiso("posCajaMovimiento") OrElse TurnoConcede("MOVIMIENTOS")
        Controls.Add(btnDepositoRetiro)
        AddHandler btnDepositoRetiro.Click, AddressOf AbrirDepositoRetiro

        ConfigurarBotonCuadrado(btnCobros, "Cobros CxC", ColumnaBoton(5), FilaBoton1)
        btnCobros.BackColor = Color.FromArgb(44, 123, 229)
        btnCobros.ForeColor = Color.White
        ' When no till shift is open, or its till is not among the branch's tills, relCobros stays
        ' Nothing. Several buttons below then fall back to user permissions alone, or to
        ' permissions plus branch settings.
        Dim relCobros As CajaResumenDTO = If(cajaDelTurnoId.HasValue, ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).FirstOrDefault(Function(c) c.Id = cajaDelTurnoId.Value), Nothing)
        ' With no till found, stock is still shown; only a till that turns it off hides it.
        muestraExistenciaCaja = (relCobros Is Nothing OrElse relCobros.MuestraExistencia)
        Me.Text = "Punto de venta" & If(relCobros IsNot Nothing, "  —  Caja " & relCobros.Codigo & If(String.IsNullOrWhiteSpace(relCobros.Descripcion), "", " (" & relCobros.Descripcion & ")"), "  —  sin turno de caja abierto")

        ' Seleccion de surtidor: solo si la caja del turno lo pide.
        AplicarVisibilidadSurtidor(relCobros IsNot Nothing AndAlso relCobros.PideSurtidor)
        ' Precio por margen de utilidad: si la caja lo activa y el usuario tiene el permiso
        ' posVenta.
        cajaAceptaPrecioMargen = (relCobros IsNot Nothing AndAlso relCobros.AceptaPrecioMargen AndAlso Sesion.TienePermiso("posVenta"))
        ' This is called only when the flag is set, so a False value triggers no call here.
        If cajaAceptaPrecioMargen Then AplicarVisibilidadCosto()
        ' With a till, the till must accept receivables collection and the user needs
        ' posCajaCobros or posVenta. Without a till, posVenta is not enough: the user needs
        ' posCajaCobros and the branch must allow collection at the till.
        btnCobros.Visible = If(relCobros IsNot Nothing, relCobros.AceptaCobranzaCxC AndAlso (Sesion.TienePermiso("posCajaCobros") OrElse Sesion.TienePermiso("posVenta")), Sesion.TienePermiso("posCajaCobros") AndAlso ClienteApi.SucursalPermiteCobranzaCaja(Sesion.SucursalPrincipalID))
        Controls.Add(btnCobros)
        AddHandler btnCobros.Click, AddressOf AbrirCobros

        ' Pago al proveedor: fila 2, última columna.
        ConfigurarBotonCuadrado(btnPagoProveedores, "Pago proveedor", ColumnaBoton(5), FilaBoton2)
        btnPagoProveedores.BackColor = Color.FromArgb(192, 57, 43)
        btnPagoProveedores.ForeColor = Color.White
        ' Same rule as collections, using the supplier payment flag, the posCajaPagoProveedores
        ' permission and the branch setting.
        btnPagoProveedores.Visible = If(relCobros IsNot Nothing, relCobros.AceptaPagoProveedores AndAlso (Sesion.TienePermiso("posCajaPagoProveedores") OrElse Sesion.TienePermiso("posVenta")), Sesion.TienePermiso("posCajaPagoProveedores") AndAlso ClienteApi.SucursalPermitePagoProveedoresCaja(Sesion.SucursalPrincipalID))
        Controls.Add(btnPagoProveedores)
        AddHandler btnPagoProveedores.Click, AddressOf AbrirPagoProveedores

        ' Devolucion: oculta hasta tener permiso
        ConfigurarBotonCuadrado(btnDevolucion, "Devolucion", ColumnaBoton(2), FilaBoton2)
        btnDevolucion.BackColor = Color.FromArgb(230, 126, 34)
        btnDevolucion.ForeColor = Color.White
        ' Without a till only posDevoluciones counts. Unlike collections, no branch setting is
        ' checked. The value is kept in muestraDevolucion as well as on the button.
        muestraDevolucion = If(relCobros IsNot Nothing, relCobros.AceptaDevoluciones AndAlso (Sesion.TienePermiso("posDevoluciones") OrElse Sesion.TienePermiso("posVenta")), Sesion.TienePermiso("posDevoluciones"))
        btnDevolucion.Visible = muestraDevolucion
        Controls.Add(btnDevolucion)
        AddHandler btnDevolucion.Click, AddressOf AbrirDevolucion

        ConfigurarBotonCuadrado(btnMermas, "Mermas", ColumnaBoton(4), FilaBoton1)
        btnMermas.BackColor = Color.FromArgb(109, 76, 65)
        btnMermas.ForeColor = Color.White
        ' Without a till the flag passed is False.
        AplicarBotonInventarios(relCobros IsNot Nothing AndAlso relCobros.AceptaMermas)
        Controls.Add(btnMermas)
        AddHandler btnMermas.Click, Sub() AbrirMermas()

        ' Pedidos por surtir: fila 1, columna 2.
        ConfigurarBotonCuadrado(btnPedidos, "Pedidos", ColumnaBoton(2), FilaBoton1)
        btnPedidos.BackColor = Color.FromArgb(142, 68, 173)
        btnPedidos.ForeColor = Color.White
        ' This depends on permissions only, not on the till.
        btnPedidos.Visible = Sesion.TienePermiso("posVenta") OrElse Sesion.TienePermiso("posDocRemision")
        Controls.Add(btnPedidos)
        AddHandler btnPedidos.Click, AddressOf AbrirPedidosPorSurtir

        ' Ver existencias de un grupo: panel derecho, fila 2, primera columna (1).
        ConfigurarBotonCuadrado(btnExistenciasGrupo, "Existencias", ColumnaBoton(1), FilaBoton2)
        btnExistenciasGrupo.BackColor = Color.FromArgb(22, 160, 133)
        btnExistenciasGrupo.ForeColor = Color.White
        AplicarBotonExistenciasGrupo(False)
        Controls.Add(btnExistenciasGrupo)
        AddHandler btnExistenciasGrupo.Click, Sub() AbrirExistenciasGrupoDeSeleccion()

        ' Facturar el ticket cobrado: panel derecho, fila 2, columna 3.
        ConfigurarBotonCuadrado(btnFacturarTicket, "Facturar", ColumnaBoton(3), FilaBoton2)
        btnFacturarTicket.BackColor = Color.FromArgb(41, 128, 185)
        btnFacturarTicket.ForeColor = Color.White
        AplicarBotonFacturarTicket(False)
        Controls.Add(btnFacturarTicket)
        AddHandler btnFacturarTicket.Click, AddressOf AbrirFacturarTicket

        ' Traspaso de entrada: fila 2, columna 4.
        ConfigurarBotonCuadrado(btnTraspasos, "Traspasos", ColumnaBoton(4), FilaBoton2)
        btnTraspasos.BackColor = Color.FromArgb(211, 84, 0)
        btnTraspasos.ForeColor = Color.White
        AplicarBotonTraspasos(False)
        Controls.Add(btnTraspasos)
        AddHandler btnTraspasos.Click, Sub() AbrirTraspasoPorRecibir()

        ' ----- Panel de venta (cliente + codigo) -----
        grpVenta.SetBounds(280, 10, 340, 410)
        Controls.Add(grpVenta)

        grpVenta.Controls.Add(New Label() With {.Text = "Cliente", .Left = 8, .Top = 25, .Width = 70})
        cboCliente.SetBounds(80, 18, 166, ProductosPorPagina)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        ' The button at the same bounds stands in for the combo. The combo stays as the data
        ' holder and the source of ClienteCambio.
        cboCliente.Visible = False   ' el seleccionador de renglones se oculta; solo queda el boton
        grpVenta.Controls.Add(cboCliente)
        AddHandler cboCliente.SelectedIndexChanged, AddressOf ClienteCambio

        ' Seleccionador de cliente: boton tactil + buscador + alta rapida.
        btnClienteSel.SetBounds(80, 18, 166, ProductosPorPagina)
        grpVenta.Controls.Add(btnClienteSel)
        AddHandler btnClienteSel.Click, Sub() AbrirEleccionCliente()
        btnClienteSel.AutoEllipsis = True
        ' SelectedIndexChanged handlers run in the order they were added: ClienteCambio, then this
        ' text refresh, then FocoAlCodigo. The focus therefore moves only after the change has
        ' been handled.
        AddHandler cboCliente.SelectedIndexChanged, Sub() btnClienteSel.Text = SeleccionClienteTexto(cboCliente)
        ' A new list or display member does not always raise SelectedIndexChanged, so the button
        ' text is refreshed here too.
        AddHandler cboCliente.DataSourceChanged, Sub() btnClienteSel.Text = SeleccionClienteTexto(cboCliente)
        AddHandler cboCliente.DisplayMemberChanged, Sub() btnClienteSel.Text = SeleccionClienteTexto(cboCliente)

        Dim btnBuscarCliente As New Button() With {.Text = "🔍", .TabStop = False}
        ' Each button sits 4 px right of the one before it, so this order must be kept. Example:
        ' btnClienteSel ends at 80 + 166 = 246, so the search button starts at 250.
        btnBuscarCliente.Location = New Point(btnClienteSel.Right + 4, btnClienteSel.Top)
        btnBuscarCliente.Size = New Size(38, ProductosPorPagina)
        grpVenta.Controls.Add(btnBuscarCliente)
        AddHandler btnBuscarCliente.Click, Sub() AbrirEleccionCliente()

        Dim btnNuevoCliente As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cliente nuevo")
        btnNuevoCliente.Location = New Point(btnBuscarCliente.Right + 4, btnClienteSel.Top)
        btnNuevoCliente.Size = New Size(38, ProductosPorPagina)
        grpVenta.Controls.Add(btnNuevoCliente)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoCliente, cboCliente, "posClientes", Function() New AltaClienteTactilForm(), New Action(AddressOf CargarCliente))

        ' Consulta de cedula.
        Dim btnCedula As New Button() With {.Text = "Cédula", .TabStop = False}
        btnCedula.Location = New Point(btnNuevoCliente.Right + 4, btnClienteSel.Top)
        btnCedula.Size = New Size(70, ProductosPorPagina)
        grpVenta.Controls.Add(btnCedula)
        AddHandler btnCedula.Click, Sub() AbrirConsultaCedula()

        ' Seleccion del tipo de documento (oculto: solo se elige al cobrar).
        Dim lblTipoDocumento As New Label() With {.Text = "Tipo de documento", .Left = 10, .Top = 58, .Width = 130, .Visible = False}
        grpVenta.Controls.Add(lblTipoDocumento)
        cboTipoDocumento.SetBounds(140, 55, 210, 24)
        cboTipoDocumento.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoDocumento.Visible = False
        grpVenta.Controls.Add(cboTipoDocumento)
        AddHandler cboTipoDocumento.SelectedIndexChanged, AddressOf TipoDocumentoCambio

        ' Seleccion del surtidor.
        lblSurtidor.Location = New Point(8, 66)
        grpVenta.Controls.Add(lblSurtidor)
        cboSurtidor.SetBounds(80, 60, 166, ProductosPorPagina)
        cboSurtidor.DropDownStyle = ComboBoxStyle.DropDownList
        cboSurtidor.Visible = False   ' seleccionador de renglones; solo queda el boton
        grpVenta.Controls.Add(cboSurtidor)
        btnSurtidorSel.SetBounds(80, 60, 166, ProductosPorPagina)
        grpVenta.Controls.Add(btnSurtidorSel)
        AddHandler btnSurtidorSel.Click, Sub() AbrirEleccionSurtidor()
        btnSurtidorSel.AutoEllipsis = True
        AddHandler cboSurtidor.SelectedIndexChanged, Sub() AlElegirSurtidor()
        AddHandler cboSurtidor.DataSourceChanged, Sub() AlElegirSurtidor()
        AddHandler cboSurtidor.DisplayMemberChanged, Sub() AlElegirSurtidor()

        btnBuscarSurtidor = New Button() With {.Text = "🔍", .TabStop = False}
        btnBuscarSurtidor.Location = New Point(btnSurtidorSel.Right + 4, btnSurtidorSel.Top)
        btnBuscarSurtidor.Size = New Size(38, ProductosPorPagina)
        grpVenta.Controls.Add(btnBuscarSurtidor)
        AddHandler btnBuscarSurtidor.Click, Sub() AbrirEleccionSurtidor()

        btnNuevoSurtidor = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar surtidor nuevo")
        btnNuevoSurtidor.Location = New Point(btnBuscarSurtidor.Right + 4, btnSurtidorSel.Top)
        btnNuevoSurtidor.Size = New Size(38, ProductosPorPagina)
        grpVenta.Controls.Add(btnNuevoSurtidor)
        btnEnviarSurtidor.Size = New Size(84, 28)
        ' It is right-aligned with btnNuevoSurtidor, so it must come after that button's Location
        ' is set.
        btnEnviarSurtidor.Location = New Point(btnNuevoSurtidor.Right - btnEnviarSurtidor.Width, btnSurtidorSel.Bottom + 6)
        grpVenta.Controls.Add(btnEnviarSurtidor)
        AddHandler btnEnviarSurtidor.Click, AddressOf EnviarConSurtidor
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoSurtidor, cboSurtidor, "posSurtidores", Function() New AltaSurtidorTactilForm(), New Action(AddressOf CargarSurtidores))
        ' This runs again because btnBuscarSurtidor and btnNuevoSurtidor are only created above.
        ' The call made before the till lookup finished ran before these instances existed.
        AplicarVisibilidadSurtidor(cajaPideSurtidor)

        ' Aviso de nota de credito pendiente (se muestra al cambiar de cliente).
        lblCredito.SetBounds(10, 102, btnEnviarSurtidor.Left - 16, 34)
        grpVenta.Controls.Add(lblCredito)

        grpVenta.Controls.Add(New Label() With {.Text = "Código, barras o descripción (F9)", .Left = 10, .Top = 138, .Width = 320})
        txtCodigo.SetBounds(10, 164, 190, 28)
        txtCodigo.Font = New Font(txtCodigo.Font.FontFamily, 11)
        grpVenta.Controls.Add(txtCodigo)
        AddHandler txtCodigo.KeyDown, AddressOf TxtCodigoKeyDown
        Dim btnBuscar As New Button() With {.Text = "Buscar (F9)", .Left = 206, .Top = 164, .Width = 124, .Height = 28}
        grpVenta.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() CargarProductos()

        ' Panel "Articulo seleccionado": muestra el resultado de la busqueda y el
        ' articulo de la linea activa.
        lblArticuloSeleccionado.SetBounds(10, 198, 320, 144)
        grpVenta.Controls.Add(lblArticuloSeleccionado)
        AddHandler pnlListas.Paint, AddressOf PintarPanelListas
        ' Tras elegir el cliente al inicio (o al cambiarlo) dejamos el foco en el
        ' campo de codigo para poder escanear o escribir sin tocar el raton.
        AddHandler cboCliente.SelectedIndexChanged, Sub() FocoAlCodigo()

        ' Teclado tactil para capturar el codigo sin teclado fisico.
        tecladoBusqueda.TextoAsociado = txtCodigo
        tecladoBusqueda.Visible = False
        Controls.Add(tecladoBusqueda)
        ' Controls added later go behind it in z-order, so the keyboard stays above them unless
        ' something else is brought to the front.
        tecladoBusqueda.BringToFront()
        ' Leaving the code box always closes the keyboard, whatever took the focus.
        AddHandler txtCodigo.LostFocus, Sub() CerrarTecladoBusqueda()
        ' Al teclear se filtran en vivo los articulos que contengan el texto; Enter
        ' cierra el teclado.
        AddHandler tecladoBusqueda.Escrito, AddressOf FiltrarMientrasEscribe
        AddHandler tecladoBusqueda.EnterPresionado, Sub() CerrarTecladoBusqueda()

        ' The search box and the Buscar button are passed as exceptions. It is activated every
        ' time the keyboard becomes visible and deactivated only when the form closes.
        Dim toqueBusqueda As New ToqueFueraDe(Me, tecladoBusqueda, New Control() {txtCodigo, btnBuscar})
        AddHandler tecladoBusqueda.VisibleChanged,
            Sub() If tecladoBusqueda.Visible Then toqueBusqueda.Activar()
        AddHandler Me.FormClosed, Sub() toqueBusqueda.Desactivar()

        ' ----- Panel de totales -----
        grpTotales.SetBounds(630, 10, 435, 410)
        Controls.Add(grpTotales)
        grpTotales.Controls.Add(New Label() With {.Text = "Partidas", .Left = 10, .Top = 10, .Width = 95, .Height = 18, .AutoSize = False, .Font = New Font(Me.Font.FontFamily, 9)})
        lblPartidas.SetBounds(10, 28, 95, 78)
        lblPartidas.AutoSize = False
        lblPartidas.TextAlign = ContentAlignment.MiddleCenter
        lblPartidas.Font = New Font(Me.Font.FontFamily, 40, FontStyle.Bold)
        lblPartidas.ForeColor = Color.FromArgb(0, 150, 60)
        lblPartidas.Text = "0"
        grpTotales.Controls.Add(lblPartidas)
        grpTotales.Controls.Add(New Label() With {.Text = "TOTAL", .Left = 115, .Top = 10, .Width = 200, .Height = 18, .AutoSize = False, .Font = New Font(Me.Font.FontFamily, 13, FontStyle.Bold)})
        lblTotal.SetBounds(115, 28, 310, 78)
        lblTotal.TextAlign = ContentAlignment.MiddleRight
        lblTotal.Font = New Font(Me.Font.FontFamily, 50, FontStyle.Bold)
        lblTotal.ForeColor = Color.FromArgb(0, 150, 60)
        grpTotales.Controls.Add(lblTotal)
        pnlListas.SetBounds(10, 110, 415, 290)
        grpTotales.Controls.Add(pnlListas)

        lblExistenciaSeleccionada.SetBounds(10, 350, 320, FilaBoton1)
        grpVenta.Controls.Add(lblExistenciaSeleccionada)
        ' Si la caja tiene reorden configurado, se muestra su panel.
        If muestraReordenEstaCaja Then
            ' Shrinking the label from 144 to 112 makes it end at 310 (198 + 112), so the reorder
            ' panel fits from 312. muestraReordenEstaCaja is read only here; changing it later
            ' does not add the panel.
            lblArticuloSeleccionado.Height = 112
            pnlReorden.SetBounds(10, 312, 320, ProductosPorPagina)
            pnlReorden.BackColor = TemaVisual.FondoClaro
            AddHandler pnlReorden.Paint, AddressOf DibujarReorden
            grpVenta.Controls.Add(pnlReorden)
        End If

        ' ----- Grid de productos: crece hacia abajo -----
        panelProductos.SetBounds(280, 430, 785, 945)
        panelProductos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ' The products panel is repaginated on resize instead of scrolling.
        panelProductos.AutoScroll = False   ' sin barras de scroll
        panelProductos.FlowDirection = FlowDirection.LeftToRight
        panelProductos.WrapContents = True
        panelProductos.BorderStyle = BorderStyle.FixedSingle
        Controls.Add(panelProductos)

        ' Al redimensionar se vuelve a calcular cuántos productos caben y a repaginar.
        AddHandler panelProductos.Resize, Sub() RepaginarProductos()
        AddHandler Me.Resize, AddressOf AlRedimensionarVenta

        ' This is set before the amount button and the TextChanged handler are wired.
        capturaPorImporte = False
        txtCantidad.SetBounds(1090, 74, 250, 34)
        txtCantidad.Font = New Font("Segoe UI", 14)
        Controls.Add(txtCantidad)

        ' Teclado numerico para capturar la cantidad por tacto.
        tecladoCantidad.TextoAsociado = txtCantidad
        ' Only the position changes; the pad keeps its own size.
        tecladoCantidad.SetBounds(1090, 112, tecladoCantidad.Width, tecladoCantidad.Height)
        Controls.Add(tecladoCantidad)

        ' Si el teclado se sale de la ventana en pantallas bajas, se desplazan
        ' los controles de cantidad hacia abajo lo justo para que entre completo.
        dyTeclado = Math.Max(0, tecladoCantidad.Bottom + 6 - 405)

        ' btnUnidadBase and btnImporte use exactly the same bounds. btnAceptarCeldaGrid covers the
        ' width of both unit buttons.
        btnUnidadBase.SetBounds(1090, 405 + dyTeclado, 120, 60)
        Controls.Add(btnUnidadBase)
        AddHandler btnUnidadBase.Click, Sub() ConfirmarPorBase()
        btnUnidadAlterna.SetBounds(1220, 405 + dyTeclado, 120, 60)
        Controls.Add(btnUnidadAlterna)
        AddHandler btnUnidadAlterna.Click, Sub() ConfirmarPorAlterna()
        btnImporte.SetBounds(1090, 405 + dyTeclado, 120, 60)
        Controls.Add(btnImporte)
        AddHandler btnImporte.Click, AddressOf ConfirmarPorImporte
        AddHandler txtCantidad.TextChanged, Sub() ActualizarEstadoUnidad()
        btnPesar.SetBounds(1360, 405 + dyTeclado, 150, 60)
        Controls.Add(btnPesar)
        AddHandler btnPesar.Click, AddressOf ConfirmarPorPeso
        ' These two buttons get no bounds here.
        Controls.Add(btnModoCaptura)
        AddHandler btnModoCaptura.Click, AddressOf AlternarModoCaptura
        Controls.Add(btnModoRenglones)
        AddHandler btnModoRenglones.Click, AddressOf AlternarModoRenglones
        btnAceptarCeldaGrid.SetBounds(1090, 405 + dyTeclado, 250, 60)
        Controls.Add(btnAceptarCeldaGrid)
        AddHandler btnAceptarCeldaGrid.Click, AddressOf TerminarEdicionCeldaGrid

        ' Factor de conversion y peso de bascula (panel derecho, sobre las unidades).
        lblFactorConversion.SetBounds(1360, 358, 260, 20)
        Controls.Add(lblFactorConversion)
        lblPesoBascula.SetBounds(1360, 382, 280, 20)
        lblPesoBascula.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblPesoBascula.Text = "Bascula: -- kg"
        lblPesoBascula.ForeColor = Color.Gray
        Controls.Add(lblPesoBascula)

        ConfigurarBotonCuadrado(btnEliminarRenglon, "Quitar renglon", ColumnaBoton(1), FilaBoton1)
        Controls.Add(btnEliminarRenglon)
        AddHandler btnEliminarRenglon.Click, AddressOf QuitarRenglon

        ConfigurarBotonCuadrado(btnLimpiar, "Limpiar", ColumnaBoton(2), FilaBoton1)
        Controls.Add(btnLimpiar)
        AddHandler btnLimpiar.Click, AddressOf BtnNuevaVentaClick

        ' Foco automatico al codigo para lectores de barras.
        AddHandler Me.Shown, Sub() FocoAlCodigo()
        ' Verificacion asincrona de impresoras (no bloquea la carga del punto de venta).
        AddHandler Me.Shown, Sub()
                                 ' These calls are not awaited, so the form keeps loading. Any
                                 ' exception raised while starting them is discarded.
                                 Try
                                     ImpresoraTicket.VerificarImpresoraPredeterminadaAsync()
                                     ImpresoraReporte.VerificarImpresoraReporteAsync()
                                 Catch
                                 End Try
                             End Sub
        AddHandler Me.Shown, Sub()
                                 Try
                                     AccesoLocal.ConectarAsync()
                                 Catch
                                 End Try
                             End Sub
        ' Precarga en segundo plano de las tablas base del catalogo al iniciar el
        ' punto de venta; al terminar se notifica.
        AddHandler Me.Shown, Sub()
                                 Dim catalogos As String() = {
                                     "clientes", "articulos", "surtidores", "cajas",
                                     "docRemision", "docCobros", "docPagoProveedores",
                                     "posDevoluciones", "docCapCostos",
                                     "capListaPrecio1", "capListaPrecio2",
                                     "capListaPrecio3", "capListaPrecio4"}
                                 Administrador.PrecargarCatalogosFormulario(
                                     Sesion.SucursalPrincipalID,
                                     catalogos,
                                     Sub(actualizadas)
                                         ' A Nothing or empty list means nothing was refreshed, so
                                         ' neither a log entry nor a notice is produced.
                                         If actualizadas Is Nothing OrElse actualizadas.Count = 0 Then Return
                                         LogApp.Registrar("Datos listos — catálogos en segundo plano: " & Join(actualizadas.ToArray(), ", "))
                                         Try
                                             ' The callback may run on another thread, so the
                                             ' notice is posted to the UI thread. BeginInvoke
                                             ' throws if the form's handle no longer exists, for
                                             ' example after closing; the Try ignores that.
                                             Me.BeginInvoke(Sub() Administrador.NotificarExito("Datos listos — " & Join(actualizadas.ToArray(), ", "), 3000, Color.FromArgb(27, 120, 60)))
                                         Catch
                                         End Try
                                     End Sub)
                             End Sub
        ConfigurarBotonCuadrado(btnCobrar, "Cobrar (F12)", ColumnaBoton(3), FilaBoton1)
        btnCobrar.BackColor = Color.FromArgb(39, 174, 96)
        btnCobrar.ForeColor = Color.White
        Controls.Add(btnCobrar)
        AddHandler btnCobrar.Click, AddressOf Cobrar

        ' Precio por margen de utilidad: diálogo para fijar el precio directo de una
        ' partida desde su margen. Columna 4 de la segunda fila del panel derecho.
        ConfigurarBotonCuadrado(btnPrecioMargen, "Precio x utilidad (F6)", ColumnaBoton(4), FilaBoton2)
        btnPrecioMargen.BackColor = Color.FromArgb(120, 80, 160)
        btnPrecioMargen.ForeColor = Color.White
        ' Visible con los permisos de ver costo y precio por margen, o si la caja lo
        ' activa y el usuario tiene el permiso posVenta.
        btnPrecioMargen.Visible = (Sesion.TienePermiso("posVerCosto") AndAlso Sesion.TienePermiso("posPrecioMargen")) OrElse (relCobros IsNot Nothing AndAlso relCobros.AceptaPrecioMargen AndAlso Sesion.TienePermiso("posVenta"))
        Controls.Add(btnPrecioMargen)
        AddHandler btnPrecioMargen.Click, Sub() AbrirPrecioPorMargen()

        ' Precios por listas múltiples: columna 3 de la segunda fila del panel derecho.
        ConfigurarBotonCuadrado(btnPrecios, "Precios", ColumnaBoton(3), FilaBoton2)
        btnPrecios.BackColor = Color.FromArgb(22, 110, 130)
        btnPrecios.ForeColor = Color.White
        ' Visible si el usuario tiene el permiso de artículos, o si la caja lo autoriza
        ' y el usuario tiene el permiso posVenta.
        btnPrecios.Visible = Sesion.TienePermiso("posArticulos") OrElse (relCobros IsNot Nothing AndAlso relCobros.AceptaPrecios AndAlso Sesion.TienePermiso("posVenta"))
        Controls.Add(btnPrecios)
        AddHandler btnPrecios.Click, Sub() AbrirListadoPrecios()

        ' Compras: columna 3 de la primera fila del panel derecho. Visible con el
        ' permiso de compras, o si la caja lo autoriza y el usuario tiene posVenta.
        ConfigurarBotonCuadrado(btnCompras, "Compras", ColumnaBoton(3), FilaBoton1)
        ' Every component passed to FromArgb must be within 0 to 255, or it throws.
        btnCompras.BackColor = Color.FromArgb(AltoTextoTile, 125, FilaBoton1)
        btnCompras.ForeColor = Color.White
        ' cxpCompra alone shows the button. Otherwise the till must allow purchases and the user
        ' needs posVenta.
        btnCompras.Visible = Sesion.TienePermiso("cxpCompra") OrElse (relCobros IsNot Nothing AndAlso relCobros.AceptaCompras AndAlso Sesion.TienePermiso("posVenta"))
        Controls.Add(btnCompras)
        AddHandler btnCompras.Click, Sub() AbrirFacturarCompra()

        ' Desglose de totales con alineacion tipo tabla: etiquetas a la izquierda y
        ' valores encolumnados sobre el margen derecho de los botones.
        Dim yDesg As Integer = 245
        Controls.Add(New Label() With {.Text = "Subtotal", .Left = 1360, .Top = yDesg, .Width = 90})
        ' This is the right edge of the fifth button column. The 260 px value labels end there, so
        ' the amounts line up with the buttons' right margin.
        Dim columnaBorde As Integer = ColumnaBoton(5) + BotonAncho
        lblSubtotal.SetBounds(columnaBorde - 260, yDesg, 260, 22)
        lblSubtotal.TextAlign = ContentAlignment.MiddleRight
        Controls.Add(lblSubtotal)
        Controls.Add(New Label() With {.Text = "Descuento", .Left = 1360, .Top = yDesg + 25, .Width = 90})
        lblDescuento.SetBounds(columnaBorde - 260, yDesg + 25, 260, 22)
        lblDescuento.TextAlign = ContentAlignment.MiddleRight
        Controls.Add(lblDescuento)
        Controls.Add(New Label() With {.Text = "Impuestos", .Left = 1360, .Top = yDesg + FilaBoton1, .Width = 90})
        lblImpuestos.SetBounds(columnaBorde - 260, yDesg + FilaBoton1, 260, 22)
        lblImpuestos.TextAlign = ContentAlignment.MiddleRight
        Controls.Add(lblImpuestos)

        ' ----- Grid de articulos del ticket -----
        grid.SetBounds(1090, 472 + dyTeclado, 780, 903 - dyTeclado)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ' Resize and Shown both call ColocarGrid, so these bounds are only the starting ones.
        AddHandler Me.Resize, Sub() ColocarGrid()
        AddHandler Me.Shown, Sub() ColocarGrid()
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        TemaVisual.GridSinAjusteManual(grid)
        grid.Font = New Font("Segoe UI", 12)
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = ProductosPorPagina
        Controls.Add(grid)
        ' Aviso bajo el grid de partidas cuando un artículo queda bajo el costo.
        lblBajoCosto = AvisoBajoCosto.ColocarBajo(grid)
        AddHandler grid.CellValueChanged, AddressOf GridCellValueChanged
        AddHandler grid.UserDeletingRow, AddressOf GridUserDeletingRow
        AddHandler grid.CurrentCellChanged, AddressOf GridCurrentCellChanged
        ' Un clic sencillo sobre la celda la lleva al editor, igual que el CurrentCellChanged.
        AddHandler grid.CellClick, Sub(s, ev)
                                       ' Header clicks (RowIndex -1) are ignored. While a row is
                                       ' being edited through the editor, clicks do not restart
                                       ' it.
                                       If ev.RowIndex >= 0 AndAlso filaEnEdicionGrid Is Nothing Then GridCurrentCellChanged(s, EventArgs.Empty)
                                   End Sub

        ' Teclas rapidas.
        AddHandler txtCantidad.KeyDown, AddressOf TxtCantidadKeyDown
        ' With KeyPreview on, the form's KeyDown gets keys such as F9 and F12 before the focused
        ' control does.
        KeyPreview = True
        AddHandler Me.KeyDown, AddressOf FormKeyDown
    End Sub

End Class
