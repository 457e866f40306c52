Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets


    Private Sub Construir()


        ' ════════════════════════════════════════════════════════════════════════
        ' IZQUIERDA — Líneas de detalle (carrito) + totales
        ' ════════════════════════════════════════════════════════════════════════
        panelLineas.SetBounds(10, 10, 260, 1365)
        ' Anchored at the bottom, the cart column grows and shrinks with the form's height.
        panelLineas.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        ' Scrolling is on here, unlike the product panel, so a long cart stays reachable.
        panelLineas.AutoScroll = True
        panelLineas.FlowDirection = FlowDirection.LeftToRight
        panelLineas.WrapContents = True
        panelLineas.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(panelLineas)


        ' ════════════════════════════════════════════════════════════════════════
        ' CENTRO — Pestaña Venta: botones de acción y grpVenta
        ' ════════════════════════════════════════════════════════════════════════
        ConfigurarBotonCuadrado(btnDepositoRetiro, "Depositos / Retiros", ColumnaBoton(1), FilaBoton2)
        btnDepositoRetiro.BackColor = Color.FromArgb(39, 174, 96)
        btnDepositoRetiro.ForeColor = Color.White
        ' This button ignores the register's flags. Either the user permission or the shift grant
        ' is enough.
        btnDepositoRetiro.Visible = Sesion.TienePermiso("posCajaMovimiento") OrElse TurnoConcede("MOVIMIENTOS")
        Me.Controls.Add(btnDepositoRetiro)
        AddHandler btnDepositoRetiro.Click, AddressOf AbrirDepositoRetiro

        ConfigurarBotonCuadrado(btnCobros, "Cobros CxC", ColumnaBoton(5), FilaBoton1)
        btnCobros.BackColor = Color.FromArgb(44, 123, 229)
        btnCobros.ForeColor = Color.White
        ' Caja del turno: sus banderas deciden la visibilidad de varios botones.
        Dim cajaDelTurno As CajaResumenDTO = If(cajaDelTurnoId.HasValue,
                                                ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).FirstOrDefault(Function(c) c.Id = cajaDelTurnoId.Value),
                                                Nothing)
        ' Sin caja del turno se muestra la existencia; con caja, manda su bandera.
        muestraExistenciaCaja = cajaDelTurno Is Nothing OrElse cajaDelTurno.MuestraExistencia
        ' La caja del turno manda en el TÍTULO de la ventana de ventas.
        Me.Text = "Punto de venta" &
                  If(cajaDelTurno IsNot Nothing,
                     "  —  Caja " & cajaDelTurno.Codigo &
                     If(String.IsNullOrWhiteSpace(cajaDelTurno.Descripcion), "", " (" & cajaDelTurno.Descripcion & ")"),
                     "  —  sin turno de caja abierto")
        ' cajaDelTurno is Nothing when there is no shift id, or when the branch's cash-register
        ' list has no entry with that id. Every flag below then takes its no-register branch.
        AplicarVisibilidadSurtidor(cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.PideSurtidor)
        ' Columna costo/precio x utilidad: la caja debe aceptarlo y el usuario
        ' debe tener la clave posVenta.
        cajaAceptaPrecioMargen = cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.AceptaPrecioMargen AndAlso
                                 Sesion.TienePermiso("posVenta")
        ' AplicarVisibilidadCosto is only called when the register and posVenta both allow it.
        ' Otherwise it is not called here at all.
        If cajaAceptaPrecioMargen Then AplicarVisibilidadCosto()
        ' Cobranza CxC: con caja, la caja y el permiso deben coincidir; sin caja,
        ' decide el permiso y la sucursal.
        btnCobros.Visible = If(cajaDelTurno IsNot Nothing,
                               cajaDelTurno.AceptaCobranzaCxC AndAlso
                               (Sesion.TienePermiso("posCajaCobros") OrElse Sesion.TienePermiso("posVenta")),
                               Sesion.TienePermiso("posCajaCobros") AndAlso
                                   ClienteApi.SucursalPermiteCobranzaCaja(Sesion.SucursalPrincipalID))
        Me.Controls.Add(btnCobros)
        AddHandler btnCobros.Click, AddressOf AbrirCobros

        ConfigurarBotonCuadrado(btnPagoProveedores, "Pago proveedor", ColumnaBoton(5), FilaBoton2)
        btnPagoProveedores.BackColor = Color.FromArgb(192, 57, 43)
        btnPagoProveedores.ForeColor = Color.White
        ' Pago a proveedor: con caja, la caja y el permiso deben coincidir; sin
        ' caja, decide el permiso y la sucursal.
        btnPagoProveedores.Visible = If(cajaDelTurno IsNot Nothing,
                                        cajaDelTurno.AceptaPagoProveedores AndAlso
                                        (Sesion.TienePermiso("posCajaPagoProveedores") OrElse Sesion.TienePermiso("posVenta")),
                                        Sesion.TienePermiso("posCajaPagoProveedores") AndAlso
                                            ClienteApi.SucursalPermitePagoProveedoresCaja(Sesion.SucursalPrincipalID))
        Me.Controls.Add(btnPagoProveedores)
        AddHandler btnPagoProveedores.Click, AddressOf AbrirPagoProveedores

        ConfigurarBotonCuadrado(btnDevolucion, "Devolucion", ColumnaBoton(2), FilaBoton2)
        btnDevolucion.BackColor = Color.FromArgb(230, 126, 34)
        btnDevolucion.ForeColor = Color.White
        ' Without a register, only posDevoluciones shows Devolución, and posVenta alone is not
        ' enough. muestraDevolucion keeps the result for use outside this method.
        muestraDevolucion = If(cajaDelTurno IsNot Nothing,
                               cajaDelTurno.AceptaDevoluciones AndAlso
                               (Sesion.TienePermiso("posDevoluciones") OrElse Sesion.TienePermiso("posVenta")),
                               Sesion.TienePermiso("posDevoluciones"))
        btnDevolucion.Visible = muestraDevolucion
        Me.Controls.Add(btnDevolucion)
        AddHandler btnDevolucion.Click, AddressOf AbrirDevolucion
        ' Merma: cuadrada.
        ConfigurarBotonCuadrado(btnMermas, "Mermas", ColumnaBoton(4), FilaBoton1)
        btnMermas.BackColor = Color.FromArgb(109, 76, 65)
        btnMermas.ForeColor = Color.White
        ' «Inventarios»: se aplica según la caja del turno acepte mermas.
        AplicarBotonInventarios(cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.AceptaMermas)
        Me.Controls.Add(btnMermas)
        AddHandler btnMermas.Click, Sub(s, ev) AbrirFacturaLibre()
        ' Pedidos por surtir.
        ConfigurarBotonCuadrado(btnPedidos, "Pedidos", ColumnaBoton(2), FilaBoton1)
        btnPedidos.BackColor = Color.FromArgb(142, 68, 173)
        btnPedidos.ForeColor = Color.White
        ' "posDocRemision" en el mismo OR que posVenta.
        btnPedidos.Visible = Sesion.TienePermiso("posVenta") OrElse Sesion.TienePermiso("posDocRemision")
        Me.Controls.Add(btnPedidos)
        AddHandler btnPedidos.Click, AddressOf AbrirPedidosPorSurtir
        ' Existencias del grupo: arranca apagado y se enciende al elegir un artículo.
        ConfigurarBotonCuadrado(btnExistenciasGrupo, "Existencias", ColumnaBoton(1), FilaBoton2)
        btnExistenciasGrupo.BackColor = Color.FromArgb(22, 160, 133)
        btnExistenciasGrupo.ForeColor = Color.White
        ' The button starts off and is switched on only once an article is chosen.
        AplicarBotonExistenciasGrupo(False)
        Me.Controls.Add(btnExistenciasGrupo)
        AddHandler btnExistenciasGrupo.Click, Sub(s, ev) AbrirExistenciasGrupoDeSeleccion()
        ' «Facturar» junto a «Cobrar»: arranca apagado.
        ConfigurarBotonCuadrado(btnFacturarTicket, "Facturar", ColumnaBoton(3), FilaBoton2)
        btnFacturarTicket.BackColor = Color.FromArgb(41, 128, 185)
        btnFacturarTicket.ForeColor = Color.White
        ' The button starts off, whatever the permissions.
        AplicarBotonFacturarTicket(False)
        Me.Controls.Add(btnFacturarTicket)
        AddHandler btnFacturarTicket.Click, AddressOf AbrirFacturarTicket


        ' ──────── grpVenta: Cliente / Tipo de documento / Surtidor / Código / Artículo / Existencia ────────
        grpVenta.SetBounds(280, 10, 340, 410)
        Me.Controls.Add(grpVenta)

        grpVenta.Controls.Add(New Label() With {.Text = "Cliente", .Left = 8, .Top = 25, .Width = 70})
        cboCliente.SetBounds(80, 18, 166, 28)
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        ' The combo stays the holder of the selected client. It is hidden, not removed, so
        ' handlers on its events still fire.
        cboCliente.Visible = False ' la sigue cargando CargarCliente; la selección la muestra el botón
        grpVenta.Controls.Add(cboCliente)
        AddHandler cboCliente.SelectedIndexChanged, AddressOf ClienteCambio
        ' Botón que muestra y abre la selección del cliente en lugar del combo.
        btnClienteSel.SetBounds(80, 18, 166, 28)
        grpVenta.Controls.Add(btnClienteSel)
        AddHandler btnClienteSel.Click, AddressOf AbrirSeleccionClienteBoton
        btnClienteSel.AutoEllipsis = True
        ' The visible button mirrors the hidden combo. Repainting on index, data source and
        ' display member changes keeps its text in step however the combo is reloaded.
        AddHandler cboCliente.SelectedIndexChanged, AddressOf PintarSeleccionCliente
        AddHandler cboCliente.DataSourceChanged, AddressOf PintarSeleccionCliente
        AddHandler cboCliente.DisplayMemberChanged, AddressOf PintarSeleccionCliente
        ' Lupa al costado de Cliente: abre la búsqueda de clientes.
        ' TabStop = False: fuera del orden de tabulación.
        Const ALTO As Integer = 28
        ' TabStop = False keeps tabbing moving from the client field straight on without landing
        ' on the lupa.
        Dim btnBuscarCliente = New Button() With {.Text = "🔍", .TabStop = False}
        btnBuscarCliente.Location = New Point(btnClienteSel.Right + 4, btnClienteSel.Top)
        btnBuscarCliente.Size = New Size(38, ALTO)
        grpVenta.Controls.Add(btnBuscarCliente)
        AddHandler btnBuscarCliente.Click, AddressOf AbrirBuscadorCliente

        ' Botón "+" junto a Cliente: alta rápida del cliente en el catálogo y
        ' carga sobre la venta.
        Dim btnNuevoCliente = CrearBotonAltaRapida("Agregar cliente nuevo")
        btnNuevoCliente.Location = New Point(btnBuscarCliente.Right + 4, btnClienteSel.Top)
        btnNuevoCliente.Size = New Size(38, ALTO)
        grpVenta.Controls.Add(btnNuevoCliente)
        VincularAltaRapida(btnNuevoCliente, cboCliente, "posClientes",
                           Function() New AltaClienteTactilForm(), AddressOf CargarCliente)

        Dim lblTipoDocumento = New Label() With {.Text = "Tipo de documento", .Left = 10, .Top = 58, .Width = 130, .Visible = False} ' lo decide el cliente, no el cajero
        grpVenta.Controls.Add(lblTipoDocumento)
        cboTipoDocumento.SetBounds(140, 55, 210, 24)
        cboTipoDocumento.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoDocumento.Visible = False ' el tipo lo fija el cliente
        grpVenta.Controls.Add(cboTipoDocumento)
        AddHandler cboTipoDocumento.SelectedIndexChanged, AddressOf TipoDocumentoCambio
        ' Surtidor: debajo de Cliente, en su propio renglón; el combo arranca donde
        ' arranca el del cliente.
        lblSurtidor.Location = New Point(8, 66)
        grpVenta.Controls.Add(lblSurtidor)
        cboSurtidor.SetBounds(80, 60, 166, ALTO)
        cboSurtidor.DropDownStyle = ComboBoxStyle.DropDownList
        cboSurtidor.Visible = False
        grpVenta.Controls.Add(cboSurtidor)
        btnSurtidorSel.SetBounds(80, 60, 166, ALTO)
        grpVenta.Controls.Add(btnSurtidorSel)
        AddHandler btnSurtidorSel.Click, AddressOf AbrirSeleccionSurtidorBoton
        btnSurtidorSel.AutoEllipsis = True
        AddHandler cboSurtidor.SelectedIndexChanged, AddressOf PintarSeleccionSurtidor
        AddHandler cboSurtidor.DataSourceChanged, AddressOf PintarSeleccionSurtidor
        AddHandler cboSurtidor.DisplayMemberChanged, AddressOf PintarSeleccionSurtidor
        ' Misma lupa que el cliente, para el surtidor. Se guarda como campo.
        btnBuscarSurtidor = New Button() With {.Text = "🔍", .TabStop = False}
        btnBuscarSurtidor.Location = New Point(btnSurtidorSel.Right + 4, btnSurtidorSel.Top)
        btnBuscarSurtidor.Size = New Size(38, ALTO)
        grpVenta.Controls.Add(btnBuscarSurtidor)
        AddHandler btnBuscarSurtidor.Click, AddressOf AbrirBuscadorSurtidor

        ' Mismo "+" al costado del surtidor (alta rápida): guarda el nuevo surtidor
        ' en el catálogo y lo carga sobre la venta.
        btnNuevoSurtidor = CrearBotonAltaRapida("Agregar surtidor nuevo")
        btnNuevoSurtidor.Location = New Point(btnBuscarSurtidor.Right + 4, btnSurtidorSel.Top)
        btnNuevoSurtidor.Size = New Size(38, ALTO)
        grpVenta.Controls.Add(btnNuevoSurtidor)

        ' Enviar con surtidor: alineado a la derecha, bajo la fila del surtidor.
        btnEnviarSurtidor.Size = New Size(84, 28)
        ' Worked layout: the selector ends at 246, the lupa spans 250 to 288 and the "+" spans 292
        ' to 330. This button is then placed at 330 - 84 = 246, top 60 + 28 + 6 = 94.
        btnEnviarSurtidor.Location = New Point(btnNuevoSurtidor.Right - btnEnviarSurtidor.Width, btnSurtidorSel.Bottom + 6)
        grpVenta.Controls.Add(btnEnviarSurtidor)
        AddHandler btnEnviarSurtidor.Click, AddressOf EnviarConSurtidor
        VincularAltaRapida(btnNuevoSurtidor, cboSurtidor, "posSurtidores",
                           Function() New AltaSurtidorTactilForm(), AddressOf CargarSurtidores)
        ' This is the second call, made with the cajaPideSurtidor field after the surtidor label,
        ' combo, button, lupa, "+" and send button are placed. Keep it after them.
        AplicarVisibilidadSurtidor(cajaPideSurtidor)

        ' Crédito anterior del cliente (saldo de su cuenta).
        lblCredito.SetBounds(10, 102, btnEnviarSurtidor.Left - 16, 34)
        ' The credit label's width, Left - 16, stops it 6 px before the send button (10 + 230 =
        ' 240 against 246).
        grpVenta.Controls.Add(lblCredito)

        grpVenta.Controls.Add(New Label() With {.Text = "Código, barras o descripción (F9)", .Left = 10, .Top = 138, .Width = 320})
        txtCodigo.SetBounds(10, 164, 190, 28)
        txtCodigo.Font = New Font(txtCodigo.Font.FontFamily, 11)
        grpVenta.Controls.Add(txtCodigo)
        AddHandler txtCodigo.KeyDown, AddressOf TxtCodigoKeyDown 'F9
        Dim btnSearch = New Button() With {.Text = "Buscar (F9)", .Left = 206, .Top = 164, .Width = 124, .Height = 28}
        grpVenta.Controls.Add(btnSearch)
        AddHandler btnSearch.Click, AddressOf BtnBuscarClick


        ' Artículo seleccionado.
        lblArticuloSeleccionado.SetBounds(10, 198, 320, 144)
        grpVenta.Controls.Add(lblArticuloSeleccionado)

        ' Ventana de precios: se pinta a mano.
        AddHandler pnlListas.Paint, AddressOf PintarPanelListas

        ' This handler is added after ClienteCambio and PintarSeleccionCliente, so the group
        ' relayout runs once both have handled the new selection.
        AddHandler cboCliente.SelectedIndexChanged, Sub()
                                                        ' Se recalcula el acomodo del grupo bajo los cambios del combo.
                                                        grpVenta.PerformLayout()
                                                    End Sub

        tecladoBusqueda.TextoAsociado = txtCodigo
        tecladoBusqueda.Visible = False
        Me.Controls.Add(tecladoBusqueda)
        ' BringToFront puts the search keypad at the top of the form's z-order. Controls added
        ' earlier are otherwise drawn over controls added later, so without this the action
        ' buttons would cover it.
        tecladoBusqueda.BringToFront() ' para que ocupe el sitio de los botones reubicados
        ' Salir del campo Código apaga el tablero.
        AddHandler txtCodigo.LostFocus, Sub()
                                            ' The keypad stays open only while Código still has
                                            ' focus and modoLocal is set. Any other focus loss
                                            ' closes it.
                                            If txtCodigo.Focused AndAlso modoLocal Then Return
                                            CerrarTecladoBusqueda()
                                        End Sub

        AddHandler tecladoBusqueda.Escrito, AddressOf FiltrarMientrasEscribe
        AddHandler tecladoBusqueda.EnterPresionado, Sub() CerrarTecladoBusqueda()

        ' Un toque fuera del tablero (y fuera de Código y Buscar) lo cierra.
        ' En el cierre del formulario se desengancha.
        Dim toqueFueraDelTablero = New ToqueFueraDe(Me, tecladoBusqueda,
                                                    New Control() {txtCodigo, btnSearch})
        ' Enganchar runs on every visibility change of the keypad, both showing and hiding. The
        ' FormClosed handler below is the only place that unhooks it.
        AddHandler tecladoBusqueda.VisibleChanged, AddressOf toqueFueraDelTablero.Enganchar
        AddHandler Me.FormClosed, Sub(s, ev) toqueFueraDelTablero.Desenganchar()

        ' ──────── Totales grandes, ARRIBA de Partidas (agrupado en grpTotales) ────────
        grpTotales.SetBounds(630, 10, 435, 410)
        Me.Controls.Add(grpTotales)

        ' Partidas: contador arriba.
        grpTotales.Controls.Add(New Label() With {.Text = "Partidas", .Left = 10, .Top = 10, .Width = 95, .Height = 18, .AutoSize = False, .Font = New Font(Me.Font.FontFamily, 9)})
        lblPartidas.SetBounds(10, 28, 95, 78)
        lblPartidas.AutoSize = False
        lblPartidas.TextAlign = ContentAlignment.MiddleCenter
        lblPartidas.Font = New Font(Me.Font.FontFamily, 40, FontStyle.Bold)
        lblPartidas.ForeColor = Color.FromArgb(0, 150, 60)
        lblPartidas.Text = "0"
        grpTotales.Controls.Add(lblPartidas)

        ' Total: número protagónico junto al contador.
        grpTotales.Controls.Add(New Label() With {.Text = "TOTAL", .Left = 115, .Top = 10, .Width = 200, .Height = 18, .AutoSize = False, .Font = New Font(Me.Font.FontFamily, 13, FontStyle.Bold)})
        lblTotal.SetBounds(115, 28, 310, 78)
        lblTotal.TextAlign = ContentAlignment.MiddleRight
        lblTotal.Font = New Font(Me.Font.FontFamily, 50, FontStyle.Bold)
        lblTotal.ForeColor = Color.FromArgb(0, 150, 60)
        grpTotales.Controls.Add(lblTotal)

        ' Ventana de precios debajo de los totales.
        pnlListas.SetBounds(10, 110, 415, 290)
        ' 110 + 290 = 400, which keeps the price panel inside grpTotales' 410 px height.
        grpTotales.Controls.Add(pnlListas)

        ' Existencia del artículo seleccionado.
        lblExistenciaSeleccionada.SetBounds(10, 350, 320, FilaBoton1)
        grpVenta.Controls.Add(lblExistenciaSeleccionada)
        ' Panel de reorden del artículo, solo si esta caja lo muestra.
        If muestraReordenEstaCaja Then
            ' The article label is shortened to 198 + 112 = 310 so the reorder panel starting at
            ' 312 fits below it.
            lblArticuloSeleccionado.Height = 112
            pnlReorden.SetBounds(10, 312, 320, 88)
            pnlReorden.BackColor = TemaVisual.FondoClaro
            AddHandler pnlReorden.Paint, AddressOf DibujarReorden
            grpVenta.Controls.Add(pnlReorden)
        End If


        ' ════════════════════════════════════════════════════════════════════════
        ' CENTRO INFERIOR — Productos Físicos (bajo grpVenta).
        ' ════════════════════════════════════════════════════════════════════════
        panelProductos.SetBounds(280, 430, 785, 945)
        panelProductos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        ' Without scrolling, tiles that do not fit in the panel cannot be scrolled into view. Only
        ' the Resize handler below reacts to size changes.
        panelProductos.AutoScroll = False
        panelProductos.FlowDirection = FlowDirection.LeftToRight
        panelProductos.WrapContents = True
        panelProductos.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(panelProductos)
        AddHandler panelProductos.Resize, AddressOf RecuadrarPanelProductos
        AddHandler Me.Resize, AddressOf AlRedimensionarVenta


        ' Capture starts out not by amount before the capture-mode buttons are built.
        capturaPorImporte = False
        ' ════════════════════════════════════════════════════════════════════════
        ' TECLADO NUMÉRICO + MODOS DE CAPTURA (costado derecho)
        ' ════════════════════════════════════════════════════════════════════════
        txtCantidad.SetBounds(1090, 74, 250, 34)
        txtCantidad.Font = New Font("Segoe UI", 14)
        Me.Controls.Add(txtCantidad)

        tecladoCantidad.TextoAsociado = txtCantidad
        tecladoCantidad.SetBounds(1090, 112, tecladoCantidad.Width, tecladoCantidad.Height)
        Me.Controls.Add(tecladoCantidad)
        ' Lo que el teclado se pasa de la fila 405 empuja hacia abajo los botones.
        dyTeclado = Math.Max(0, tecladoCantidad.Bottom + 6 - 405)

        ' Botones de modo bajo el teclado: "Unidad base" / "Unidad alterna" en una
        ' fila y "Por importe".
        btnUnidadBase.SetBounds(1090, 405 + dyTeclado, 120, 60)
        Me.Controls.Add(btnUnidadBase)
        AddHandler btnUnidadBase.Click, AddressOf btnUnidadBase_Click
        btnUnidadAlterna.SetBounds(1220, 405 + dyTeclado, 120, 60)
        Me.Controls.Add(btnUnidadAlterna)
        AddHandler btnUnidadAlterna.Click, AddressOf btnUnidadAlterna_Click
        ' This button has the same bounds as btnUnidadBase, and btnAceptarCeldaGrid covers both.
        ' Moving one means moving the others.
        btnImporte.SetBounds(1090, 405 + dyTeclado, 120, 60)
        Me.Controls.Add(btnImporte)
        AddHandler btnImporte.Click, AddressOf ConfirmarPorImporte


        AddHandler txtCantidad.TextChanged, AddressOf CantidadTextChanged
        ' "Peso" a la derecha del teclado.
        btnPesar.SetBounds(1360, 405 + dyTeclado, 150, 60)
        Me.Controls.Add(btnPesar)
        AddHandler btnPesar.Click, AddressOf ConfirmarPorPeso
        Me.Controls.Add(btnModoCaptura)
        AddHandler btnModoCaptura.Click, AddressOf AlternarModoCaptura
        ' Botón de renglones en grilla.
        Me.Controls.Add(btnModoRenglones)
        AddHandler btnModoRenglones.Click, AddressOf AlternarModoRenglones

        ' Cuando se edita un renglón de la grilla, el teclado captura esa
        ' cantidad; "Aceptar" confirma la edición.
        btnAceptarCeldaGrid.SetBounds(1090, 405 + dyTeclado, 250, 60)
        Me.Controls.Add(btnAceptarCeldaGrid)
        AddHandler btnAceptarCeldaGrid.Click, AddressOf TerminarEdicionCeldaGrid

        'factor de conversion del artículo seleccionado (lado derecho)
        lblFactorConversion.SetBounds(1360, 358, 260, 20)
        Me.Controls.Add(lblFactorConversion)
        ' Peso leído de la báscula.
        lblPesoBascula.SetBounds(1360, 382, 280, 20)
        lblPesoBascula.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblPesoBascula.Text = "Bascula: -- kg"
        lblPesoBascula.ForeColor = Color.Gray
        Me.Controls.Add(lblPesoBascula)


        ' ════════════════════════════════════════════════════════════════════════
        ' Acciones sobre el ticket
        ' ════════════════════════════════════════════════════════════════════════
        ' Quitar el renglón del ticket (corrección de artículo mal puesto).
        ConfigurarBotonCuadrado(btnEliminarRenglon, "Quitar renglon", ColumnaBoton(1), FilaBoton1)
        Me.Controls.Add(btnEliminarRenglon)
        AddHandler btnEliminarRenglon.Click, AddressOf QuitarRenglon
        ConfigurarBotonCuadrado(btnLimpiar, "Limpiar", ColumnaBoton(2), FilaBoton1)
        Me.Controls.Add(btnLimpiar)
        AddHandler btnLimpiar.Click, AddressOf BtnNuevaVentaClick

        ' Ventas SIEMPRE a precio 1 de entrada
        AddHandler Me.Shown, AddressOf FijaPrecio1

        ' Shown handlers run in the order added. FijaPrecio1 runs first, then WireCambioCliente,
        ' then the two repaints, and the splitter adjustment added further down runs last.
        AddHandler Me.Shown, AddressOf WireCambioCliente
        AddHandler Me.Shown, AddressOf PintarSeleccionCliente
        AddHandler Me.Shown, AddressOf PintarSeleccionSurtidor

        ConfigurarBotonCuadrado(btnCobrar, "Cobrar (F12)", ColumnaBoton(3), FilaBoton1)
        btnCobrar.BackColor = Color.FromArgb(39, 174, 96)
        btnCobrar.ForeColor = Color.White
        Me.Controls.Add(btnCobrar)
        AddHandler btnCobrar.Click, AddressOf Cobrar

        ' ── Precio x utilidad ──
        ConfigurarBotonCuadrado(btnPrecioMargen, "Precio x utilidad (F6)", ColumnaBoton(4), FilaBoton2)
        btnPrecioMargen.BackColor = Color.FromArgb(120, 80, 160)
        btnPrecioMargen.ForeColor = Color.White
        ' Visible si el usuario puede ver el costo y el precio margen, o si la caja
        ' acepta el precio x utilidad y el usuario trae posVenta.
        btnPrecioMargen.Visible = (Sesion.TienePermiso("posVerCosto") AndAlso Sesion.TienePermiso("posPrecioMargen")) _
             OrElse (cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.AceptaPrecioMargen AndAlso Sesion.TienePermiso("posVenta"))
        Me.Controls.Add(btnPrecioMargen)
        AddHandler btnPrecioMargen.Click, AddressOf AbrirEditorPrecioMargen

        ConfigurarBotonCuadrado(btnPrecios, "Precios", ColumnaBoton(3), FilaBoton2)
        btnPrecios.BackColor = Color.FromArgb(22, 110, 130)
        btnPrecios.ForeColor = Color.White
        ' Se ofrece si se tiene el permiso global, o si la caja acepta precios y
        ' el usuario trae posVenta.
        btnPrecios.Visible = Sesion.TienePermiso("posArticulos") _
             OrElse (cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.AceptaPrecios AndAlso Sesion.TienePermiso("posVenta"))
        Me.Controls.Add(btnPrecios)
        AddHandler btnPrecios.Click, AddressOf EntrarVentasPorPrecios

        ConfigurarBotonCuadrado(btnCompras, "Compras", ColumnaBoton(3), FilaBoton1)
        btnCompras.BackColor = Color.FromArgb(50, 125, 180)
        btnCompras.ForeColor = Color.White
        ' Visible si el usuario es comprador (cxpCompra), o si la caja acepta
        ' compras y el usuario trae posVenta.
        btnCompras.Visible = Sesion.TienePermiso("cxpCompra") _
             OrElse (cajaDelTurno IsNot Nothing AndAlso cajaDelTurno.AceptaCompras AndAlso Sesion.TienePermiso("posVenta"))
        Me.Controls.Add(btnCompras)
        AddHandler btnCompras.Click, AddressOf EntrarVentasPorCompras


        ' ════════════════════════════════════════════════════════════════════════
        ' Labels de totales en el costado derecho
        ' ════════════════════════════════════════════════════════════════════════
        Dim yTotales As Integer = 245
        Me.Controls.Add(New Label() With {.Text = "Subtotal", .Left = 1360, .Top = yTotales, .Width = 90})
        Dim xCol As Integer = ColumnaBoton(5) + BotonAncho
        ' xCol is the right edge of button column 5. The 260 px labels end exactly there, lining
        ' their right-aligned amounts up with the buttons.
        lblSubtotal.SetBounds(xCol - 260, yTotales, 260, 22)
        lblSubtotal.TextAlign = ContentAlignment.MiddleRight
        Me.Controls.Add(lblSubtotal)

        Me.Controls.Add(New Label() With {.Text = "Descuento", .Left = 1360, .Top = yTotales + 25, .Width = 90})
        lblDescuento.SetBounds(xCol - 260, yTotales + 25, 260, 22)
        lblDescuento.TextAlign = ContentAlignment.MiddleRight
        Me.Controls.Add(lblDescuento)

        Me.Controls.Add(New Label() With {.Text = "Impuestos", .Left = 1360, .Top = yTotales + 50, .Width = 90})
        lblImpuestos.SetBounds(xCol - 260, yTotales + 50, 260, 22)
        lblImpuestos.TextAlign = ContentAlignment.MiddleRight
        Me.Controls.Add(lblImpuestos)


        ' ════════════════════════════════════════════════════════════════════════
        ' GRILLA DE RENGLONES DEL TICKET (costado derecho, bajo el teclado)
        ' ════════════════════════════════════════════════════════════════════════
        grid.SetBounds(1090, 472 + dyTeclado, 780, 903 - dyTeclado)
        ' The grid's top and height both move by dyTeclado, so its bottom edge stays at 1375. For
        ' example, with dyTeclado = 21 the grid runs from 493 for 882 px. That bottom matches
        ' panelLineas (10 + 1365) and panelProductos (430 + 945), so the three columns end level.
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler Me.Resize, AddressOf AlRedimensionarVenta
        ' Ajuste del splitter DESPUÉS del layout inicial.
        AddHandler Me.Shown, Sub(s, ev)
                                 Dim spV = TemaVisual.HallarSplitterVentana(grid)
                                 If spV IsNot Nothing Then
                                     RedondearCualquierSplitter(spV)
                                 End If
                             End Sub
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        ' Ancho automático, como los grids de las demás ventanas.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        TemaVisual.GridSinAjusteManual(grid)
        grid.Font = New Font("Segoe UI", 12)
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 40
        Me.Controls.Add(grid)
        ' Aviso de venta bajo costo, al pie de la grilla.
        lblBajoCosto = AvisoBajoCosto.ColocarBajo(grid)

        AddHandler grid.CellValueChanged, AddressOf GridCellValueChanged
        AddHandler grid.UserDeletingRow, AddressOf GridUserDeletingRow
        AddHandler grid.CurrentCellChanged, AddressOf GridCurrentCellChanged
        AddHandler grid.CellClick,
            Sub(s, ev)
                ' A click re-runs the current-cell logic even when the current cell did not
                ' change. Header clicks (RowIndex -1) and clicks during a grid row edit are
                ' ignored.
                If ev.RowIndex >= 0 AndAlso filaEnEdicionGrid Is Nothing Then GridCurrentCellChanged(s, EventArgs.Empty)
            End Sub

        AddHandler txtCantidad.KeyDown, AddressOf TxtCantidadKeyDown

        ' Teclas del formulario
        Me.KeyPreview = True
        ' KeyPreview, set just above, lets FormKeyDown see keys before the focused control, so the
        ' function-key shortcuts work from any field.
        AddHandler Me.KeyDown, AddressOf FormKeyDown

    End Sub



End Class
