' Builds the supervisor's touch desktop. The constructor hands the title to the base class, fills
' several sections with cards, then applies the theme. Each card's Boolean argument comes from
' Sesion.TienePermiso. Its action is either a lambda that opens a modal dialog inside Using, or a
' private method of this form. DespuesDeUnaAccion and TurnoPropio both look up the current user's
' open register session in the main branch. The first uses it to refresh the status label; the
' second serves AbrirCaja, AbrirCompras and CerrarCaja.
Imports TELTAREL.Core.DTOs

Public Class SupervisorShellForm
    Inherits EscritorioTouchBase

    ''' <summary>
    ''' The base constructor receives the title first. Construir must then run before AplicarTema,
    ''' so the theme also reaches the sections and cards it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New("Supervisor de cajas")
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Asks the API for the user's open session in the main branch and picks one of two texts and
    ''' one of two colours depending on whether a session came back. The look-up is the same one
    ''' TurnoPropio makes, but failures are handled differently here.
    ''' </summary>
    Protected Overrides Sub DespuesDeUnaAccion()
        Try
            Dim turno = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            lblEstado.Text = If(turno Is Nothing, "Sin caja abierta", "Caja abierta")
            lblEstado.ForeColor = If(turno Is Nothing, Color.FromArgb(186, 202, 226), Color.FromArgb(110, 231, 183))
        Catch
            lblEstado.Text = ""
        End Try
    End Sub

    Private Sub Construir()
        ' Despite its name, the lambda checks any permission key, not only inventory ones. Every
        ' Boolean passed to Agregar below is built from it while the form is being constructed.
        Dim puedeInventarios = Function(permiso As String) Sesion.TienePermiso(permiso)
        ' Ajustes de la lista general (Merma, Ajuste de sobrantes, Traspaso) que el
        ' supervisor ubica como tarjetas; "invMerma"/"invMovimiento" controlan la
        ' merma e insumos, el sobrante su familia y el traspaso el suyo.
        Dim mermaOk = puedeInventarios("invMerma") OrElse puedeInventarios("invMovimiento")
        ' Example: a user holding only invMovimiento gets both mermaOk and sobranteOk as True.
        ' traspasoOk needs its own key, invTraspasoAlmacen.
        Dim sobranteOk = puedeInventarios("invMermaInversa") OrElse puedeInventarios("invMovimiento")
        Dim traspasoOk = puedeInventarios("invTraspasoAlmacen")

        ' The operations and lookups sections get three columns, as do inventory and fiscal.
        ' Tickets and Catálogo keep the base default.
        Dim sOperar = NuevaSeccion("Operación de caja", TemaVisual.Acento)
        sOperar.Columnas = 3
        Dim sRecord = NuevaSeccion("Consultas de caja", TemaVisual.Secundario)
        sRecord.Columnas = 3

        ' Opening a register depends on posCaja alone. Closing accepts posCaja or
        ' posTurnosAbiertos, so a supervisor without a register of their own can still reach other
        ' open sessions.
        Agregar(sOperar, "Abrir caja", puedeInventarios("posCaja"), AddressOf AbrirCaja,
            "Abre tu turno; el fondo sale de tu repositorio")
        Agregar(sOperar, "Pago proveedor", puedeInventarios("posCajaPagoProveedores"), AddressOf AbrirPagoProveedores,
            "Pago a proveedores desde tu caja")
        Agregar(sOperar, "Cobros CxC", puedeInventarios("posCajaCobros"), AddressOf AbrirCobros,
            "Cobrar cuentas por cobrar")
        ' Each lambda builds its dialog inside Using, so the dialog is disposed as soon as
        ' ShowDialog returns. Passing Me makes this form the dialog's owner.
        Agregar(sRecord, "Cobros de clientes", puedeInventarios("cxcEstadoCuenta"), Sub()
                                                                                        Using f As New EstadoCuentaClienteForm(Nothing)
                                                                                            f.ShowDialog(Me)
                                                                                        End Using
                                                                                    End Sub,
                            "Estado de cuenta del cliente: ver, reimprimir y cancelar cobros y cargos de cualquier caja")
        Agregar(sRecord, "Pagos a proveedores", puedeInventarios("cxpEstadoCuenta"), Sub()
                                                                                         Using f As New EstadoCuentaProveedorForm(Nothing)
                                                                                             f.ShowDialog(Me)
                                                                                         End Using
                                                                                     End Sub,
                            "Estado de cuenta del proveedor: ver y cancelar pagos y cargos")
        Agregar(sRecord, "Gastos", puedeInventarios("gtoConsulta"), Sub()
                                                                        Using f As New ConsultaGastosForm()
                                                                            f.ShowDialog(Me)
                                                                        End Using
                                                                    End Sub,
                            "Gastos de cualquier caja: ver y cancelar")
        ' Holding either the returns permission or the cancel-return permission is enough to show
        ' this card.
        Agregar(sRecord, "Devoluciones de cajas", puedeInventarios("posDevoluciones") OrElse puedeInventarios("posCancelarDevolucion"),
                            Sub()
                                Using f As New ConsultaDevolucionesVentaForm()
                                    f.ShowDialog(Me)
                                End Using
                            End Sub,
                            "Devoluciones de tickets de todas las cajas: caja, motivo, cantidad; ver y cancelar")
        Agregar(sRecord, "Devol. a proveedor", puedeInventarios("cxpDevoluciones"), Sub()
                                                                                        Using f As New GestorDevolucionesCompraForm()
                                                                                            f.ShowDialog(Me)
                                                                                        End Using
                                                                                    End Sub,
                            "Devoluciones a proveedor: ver y cancelar")
        ' The pending-receipts entry and the ledger card below use exactly the same three-way
        ' permission test.
        AgregarPendientesDeRecibir(sOperar, puedeInventarios("posCajaMovimiento") OrElse puedeInventarios("posCajaMovimientosConsulta") OrElse puedeInventarios("cxcCobranza"))
        Agregar(sRecord, "Mi libro diario", puedeInventarios("posCajaMovimiento") OrElse puedeInventarios("posCajaMovimientosConsulta") OrElse puedeInventarios("cxcCobranza"), AddressOf MiLibro,
            "Cada movimiento que llegó a mi repositorio, con su saldo; filtros por fecha, tipo, importe y texto")
        ' "Retirar y gastar" and "Movimientos de las cajas" both call DepositoRetiro, which opens
        ' the same form in the same mode. Only the gating key differs: posCajaMovimiento versus
        ' posCajaMovimientosConsulta.
        Agregar(sOperar, "Retirar y gastar", puedeInventarios("posCajaMovimiento"), AddressOf DepositoRetiro,
            "Retirar y gastar de mi repositorio")
        Agregar(sRecord, "Movimientos de las cajas", puedeInventarios("posCajaMovimientosConsulta"), AddressOf DepositoRetiro,
            "Lo que han movido las cajas y mi repositorio")
        Agregar(sRecord, "Cortes", puedeInventarios("posCortesCaja"),
            Sub()
                Using f As New CortesTouchForm()
                    f.ShowDialog(Me)
                End Using
            End Sub,
            "Reimprimir y ver los cortes de caja")
        Agregar(sOperar, "Cerrar caja",
            puedeInventarios("posCaja") OrElse puedeInventarios("posTurnosAbiertos"),
            AddressOf CerrarCaja,
            "Corte y cierre de tu turno; sin turno propio, el de cualquier caja abierta")
        ' The cash count opens through ArqueoCajaForm's shared Abrir helper with this form as
        ' owner, rather than through a local Using block.
        Agregar(sOperar, "Arqueo de caja", puedeInventarios("posArqueoCaja"), Sub() ArqueoCajaForm.Abrir(Me),
            "Contar el efectivo de una caja abierta (conteo sorpresa)")
        Agregar(sRecord, "Arqueos y diferencias", puedeInventarios("posArqueosConsulta"), Sub()
                                                                                              Using f As New ArqueosConsultaForm()
                                                                                                  f.ShowDialog(Me)
                                                                                              End Using
                                                                                          End Sub,
            "Los arqueos hechos y sus diferencias")
        ' Tareas de tesorería de quienes la supervisan.
        Agregar(sOperar, "Calendario de pagos", puedeInventarios("tesPagosDelDia"), Sub()
                                                                                        Using f As New PagosDelDiaForm()
                                                                                            f.ShowDialog(Me)
                                                                                        End Using
                                                                                    End Sub,
            "Lo programado para hoy (nómina, pagos, proveedores): confirmar o reprogramar")
        ' Lo que las cajeras le piden al supervisor; llega solo, como aviso morado.
        Agregar(sOperar, "Autorizaciones", puedeInventarios("autorizaSupervisor"), Sub()
                                                                                       Using f As New SolicitudesAutorizacionForm()
                                                                                           f.ShowDialog(Me)
                                                                                       End Using
                                                                                   End Sub,
            "Lo que piden las cajeras; llega solo, como aviso morado arriba")
        ' Corrige un cobro de Banamex que la cajera marcó a Multiva (o al revés): mueve
        ' el cobro de la caja al otro repositorio y pone la cuenta correcta.
        Agregar(sOperar, "Cambiar banco de un cobro", puedeInventarios("tesReasignarCuentaPago"), Sub()
                                                                                                       Using f As New ReasignarCuentaPagoForm()
                                                                                                           f.ShowDialog(Me)
                                                                                                       End Using
                                                                                                   End Sub,
            "La cajera cobró en Multiva y marcó Banamex (o al revés): mover el cobro al banco correcto")

        Dim sTickets = NuevaSeccion("Tickets", TemaVisual.Secundario)
        ' Any one of three keys shows this card. The fiscal section reuses AbrirTickets for its
        ' own card, gated on fisFacturarCapturados alone.
        Agregar(sTickets, "Tickets", puedeInventarios("posConsultaVentas") OrElse puedeInventarios("posVentaCancelar") OrElse puedeInventarios("fisFacturarCapturados"), AddressOf AbrirTickets,
            "Reimprimir, cancelar y facturar tickets de cualquier caja")
        ' Passes True to GestorDevolucionesForm unchanged.
        Agregar(sTickets, "Devolución", puedeInventarios("posDevoluciones"), Sub()
                                                                                 Using f As New GestorDevolucionesForm(True)
                                                                                     f.ShowDialog(Me)
                                                                                 End Using
                                                                             End Sub,
                            "Devolución de venta")

        ' Producir y Existencias, junto con Compras, Pedir a hermana y Corregir
        ' costos, van en esta sección.
        Dim sInventarios = NuevaSeccion("Inventario y compras", Color.FromArgb(230, 126, 34))
        ' The section colour is given directly as an RGB value rather than taken from TemaVisual.
        sInventarios.Columnas = 3
        Agregar(sInventarios, "Compras", puedeInventarios("cxpCompra"), AddressOf AbrirCompras,
            "Registrar una compra")
        Agregar(sInventarios, "Pedir a hermana", puedeInventarios("cxpPedidoHermana"), Sub()
                                                                                         Using f As New PedidoHermanaForm(Nothing)
                                                                                             f.ShowDialog(Me)
                                                                                         End Using
                                                                                     End Sub,
            "Pedido a una empresa hermana")
        Agregar(sInventarios, "Corregir costos", puedeInventarios("invAjusteCosto"), Sub()
                                                                                         Using f As New CorregirCostosCompraTactilForm()
                                                                                             f.ShowDialog(Me)
                                                                                         End Using
                                                                                     End Sub,
                            "Corregir el costo de una compra")
        ' The title and the enabled flag both come from mermaOk, sobranteOk, traspasoOk and
        ' PuedeFisico. The lambda closes over the three flags, so a click uses their
        ' construction-time values, while PuedeFisico is called again at that moment.
        Agregar(sInventarios, InventariosCajaForm.Titulo(mermaOk, sobranteOk, traspasoOk, InventariosCajaForm.PuedeFisico()), mermaOk OrElse sobranteOk OrElse traspasoOk OrElse InventariosCajaForm.PuedeFisico(), Sub() InventariosCajaForm.Abrir(Me, mermaOk, sobranteOk, traspasoOk, InventariosCajaForm.PuedeFisico()),
            "Merma, ajuste de sobrantes y traspaso")
        ' traspasosOk is computed once. When it is False, the fixed title "Traspasos" is used and
        ' TraspasosCajaForm.Titulo is never called.
        Dim traspasosOk = TraspasosCajaForm.Puede(True)
        Agregar(sInventarios, If(traspasosOk, TraspasosCajaForm.Titulo(True), "Traspasos"), traspasosOk, Sub() TraspasosCajaForm.Abrir(Me, True),
            "Traspasos entre sucursales: pedir, enviar, recibir, devolver y consultar")
        Agregar(sInventarios, "Movimiento de inventario", puedeInventarios("invMovimiento"), Sub()
                                                                                                 ' This dialog is themed explicitly before it is
                                                                                                 ' shown, unlike the lambdas that call ShowDialog
                                                                                                 ' directly.
                                                                                                 Using f As New MovimientoInventarioForm(False, False, False)
                                                                                                     TemaVisual.AplicarTema(f)
                                                                                                     f.ShowDialog(Me)
                                                                                                 End Using
                                                                                             End Sub,
            "Entradas, salidas y cambio de clave de un producto a otro")
        Agregar(sInventarios, "Producir", puedeInventarios("proProducirTactil"), Sub()
                                                                                     Using f As New ProduccionTactilForm(True)
                                                                                         f.ShowDialog(Me)
                                                                                     End Using
                                                                                 End Sub,
            "Órdenes de producción")
        Agregar(sInventarios, "Existencias", puedeInventarios("invExistenciasGrupo"),
                            Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Me, 0, ""),
                            "Existencias en sucursales y empresas hermanas")
        ' "Mis movimientos" vive en el módulo Inventarios (opción de la lista); aquí
        ' se repite como acción.
        Agregar(sInventarios, "Mis movimientos", puedeInventarios("invMisMovimientos"), Sub()
                                                                                             Using f As New MisMovimientosForm()
                                                                                                 f.ShowDialog(Me)
                                                                                             End Using
                                                                                         End Sub,
            "Lo que registraste; cancela lo tuyo")

        Dim sArt = NuevaSeccion("Catálogo", TemaVisual.Primario)
        ' Artículos y Precios bajo el permiso único "posArticulos".
        Agregar(sArt, "Artículos", puedeInventarios("posArticulos"), AddressOf AbrirArticulos,
            "Panel de artículos")
        Agregar(sArt, "Precios", puedeInventarios("posArticulos"), AddressOf AbrirPrecios,
            "Cambiar los precios de un artículo")
        ' Each form is created inline and handed to AbrirMaximizado, which themes it, maximises it
        ' and disposes it afterwards.
        Agregar(sArt, "Catálogo general", puedeInventarios("posCatalogoGeneral"), Sub() AbrirMaximizado(New CatalogoGeneralForm()), "Artículos con costos y existencias")
        Agregar(sArt, "Proveedores", puedeInventarios("posCatalogoProveedores"), Sub() AbrirMaximizado(New CatalogoProveedoresForm()), "Panel de proveedores")
        Agregar(sArt, "Clientes", puedeInventarios("posCatalogoClientes"), Sub() AbrirMaximizado(New CatalogoClientesForm()), "Panel de clientes")
        ' This card checks posClientes, not posCatalogoClientes, which gates the card above.
        Agregar(sArt, "Validar en el SAT", puedeInventarios("posClientes"), Sub() AbrirMaximizado(New ValidarClientesSatForm()), "Validar RFC y datos fiscales de los clientes")

        ' Fiscal: el panel de facturas timbradas más las facturas directas y el
        ' facturar-ticket.
        Dim sFiscal = NuevaSeccion("Fiscal", Color.FromArgb(142, 68, 173))
        sFiscal.Columnas = 3
        Agregar(sFiscal, "Panel de facturas", puedeInventarios("fisConsultaCfdi"), Sub() AbrirMaximizado(New ConsultaCfdiForm(Nothing)), "Facturas timbradas: consultar, reimprimir, cancelar")
        Agregar(sFiscal, "Factura directa", puedeInventarios("fisFacturaDirecta"), Sub() AbrirMaximizado(New DocumentoVentaForm("VS0104")), "Factura a un cliente sin pasar por un ticket")
        Agregar(sFiscal, "Facturar un ticket", puedeInventarios("fisFacturarCapturados"), AddressOf AbrirTickets,
            "Cambiar el cliente de un ticket y facturarlo")
        ' The shared account card appears with either the printer-configuration key or posCaja.
        AgregarCuentaComun(puedeInventarios("impresoraConfig") OrElse puedeInventarios("posCaja"))
        ' Armar runs last, after every section and card has been added, with the same title given
        ' to the base constructor.
        Armar("Supervisor de cajas")
    End Sub

    ' El turno propio del supervisor.
    Private Function TurnoPropio() As CajaSesionDTO
        ' An API exception shows a warning and returns Nothing. Callers therefore receive the same
        ' value as when no session is open.
        Try
            Return ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el turno de la caja: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End Try
    End Function

    Private Sub AbrirCaja()
        ' If the look-up failed, TurnoPropio has already warned and returned Nothing, so execution
        ' continues to the opening form just as when there is no session.
        If TurnoPropio() IsNot Nothing Then
            MessageBox.Show("Ya tienes una caja abierta.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New CajaAperturaForm("")
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPagoProveedores()
        ' Uses a look-up specific to supplier payments rather than TurnoPropio. Its result,
        ' possibly Nothing, goes straight to the form, and any exception from the call is not
        ' caught here.
        Dim turno = ClienteApi.ObtenerSesionAbiertaParaPagoProveedores(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using f As New PagoProveedorCajaForm(turno)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirCobros()
        ' Same pattern, using the look-up specific to collections. True is passed unchanged to
        ' CobrosForm.
        Dim turno = ClienteApi.ObtenerSesionAbiertaParaCobranza(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using f As New CobrosForm(turno, True)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirTickets()
        Using f As New FacturarTicketForm(True)
            f.ShowDialog(Me)
        End Using
    End Sub
    Private Sub AbrirArticulos()
        ' Follows the same steps as AbrirMaximizado, written out inline for
        ' ArticulosForm(Nothing).
        Using f As New ArticulosForm(Nothing)
            TemaVisual.AplicarTema(f)
            f.WindowState = FormWindowState.Maximized
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirMaximizado(frm As Form)
        ' Using on the parameter disposes the caller's form once the dialog closes, so a form
        ' passed here cannot be shown again afterwards.
        Using frm
            TemaVisual.AplicarTema(frm)
            frm.WindowState = FormWindowState.Maximized
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPrecios()
        Dim idArticulo As Integer
        Using buscador As New BuscarArticuloForm("", Nothing, False, False, False, False)
            ' Cancelling, or an OK whose id is zero or below, leaves before any price form opens.
            ' Exit Sub inside Using still disposes the search form.
            If buscador.ShowDialog(Me) <> DialogResult.OK OrElse buscador.SelectedArticuloId <= 0 Then Exit Sub
            idArticulo = buscador.SelectedArticuloId
        End Using
        ' The search form has already been disposed by this point. Only the saved integer id and
        ' the main branch reach the price form.
        Using f As New PreciosArticuloCajaForm(idArticulo, Sesion.SucursalPrincipalID)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirCompras()
        ' With no session, or after a failed read, caja stays Nothing and the purchase is not tied
        ' to a register.
        Dim turno = TurnoPropio()
        Dim caja As CajaResumenDTO = Nothing
        Try
            ' CajaId is nullable. Without a value, the branch's register list is never fetched.
            If turno IsNot Nothing AndAlso turno.CajaId.HasValue Then
                ' FirstOrDefault returns Nothing when no register of the branch has that id. That
                ' leaves aceptaCompras False as well.
                caja = ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).
                    FirstOrDefault(Function(x) x.Id = turno.CajaId.Value)
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la caja: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Trace: session 12 on register 5, whose AceptaCompras is True, gives compraTipo =
        ' caja.CompraTipo and session id 12. No session, no matching register, or AceptaCompras
        ' False gives "CE0104" and a null session id.
        Dim aceptaCompras = (caja IsNot Nothing AndAlso caja.AceptaCompras)
        Dim compraTipo = If(aceptaCompras, caja.CompraTipo, "CE0104")
        ' The CType to Long? keeps the Nothing branch as a null value; without it, If could infer
        ' a plain numeric type and turn Nothing into 0. posArticulos is checked at call time for
        ' the last argument.
        Using f As New CompraTactilForm(If(aceptaCompras, CType(turno.Id, Long?), Nothing), compraTipo, Nothing, Sesion.TienePermiso("posArticulos"))
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub DepositoRetiro()
        ' La caja del supervisor se mueve desde su repositorio en modo movimientos.
        Using f As New RepositorioPropioForm(True)
            f.ShowDialog(Me)
        End Using
    End Sub

    ' Su repositorio, como libro paso por paso: cada entrada con su importe y el
    ' saldo corrido. Filtros por fecha, tipo, importe y texto.
    Private Sub MiLibro()
        Dim rep As RepositorioPropioDTO = Nothing
        Try
            ' An exception shows an error and stops here. A Nothing result, or one whose Existe is
            ' False, shows an information message instead. As a result, the ledger form only
            ' receives the Id and Nombre of a repository that exists.
            rep = ClienteApi.ObtenerMiRepositorio()
        Catch ex As Exception
            MessageBox.Show("No se pudo leer tu repositorio: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If rep Is Nothing OrElse Not rep.Existe Then
            MessageBox.Show("No tienes un repositorio de dinero a tu cargo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New LibroRepositorioForm(rep.Id, rep.Nombre)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MiSaldo()
        ' Opens RepositorioPropioForm with False, the opposite mode from DepositoRetiro.
        Using f As New RepositorioPropioForm(False)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CerrarCaja()
        ' A read error also lands in the no-session branch, right after TurnoPropio's warning.
        Dim turno = TurnoPropio()
        If turno Is Nothing Then
            ' Sin turno propio, con el permiso de turnos abiertos el supervisor ve
            ' las cajas abiertas y puede cerrar cualquiera.
            If Sesion.TienePermiso("posTurnosAbiertos") Then
                Using f As New TurnosAbiertosForm()
                    f.ShowDialog(Me)
                End Using
            Else
                ' Without a session and without posTurnosAbiertos, the user only gets this message
                ' and nothing opens.
                MessageBox.Show("No tienes una caja abierta, y no tienes el permiso Turnos abiertos para cerrar la de otra persona.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If
        Using f As New CajaCierreForm(turno, False)
            ' Only an OK result from the closing form produces the confirmation; any other result
            ' closes silently. The False argument is passed unchanged to CajaCierreForm.
            If f.ShowDialog(Me) = DialogResult.OK Then
                MessageBox.Show("Caja cerrada correctamente.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub
End Class
