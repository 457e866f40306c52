''' <summary>
''' La ventana del cajero: la venta abierta dentro de ella y, arriba, la barra con lo demas que hace
''' la caja (depositos y retiros, merma, cobros, pagos, compras, precios, existencias, traspasos y
''' el cierre). Cada boton aparece solo con su permiso. Al mostrarse abre la venta del turno.
''' </summary>
Public Class CajeroShellForm
    Inherits Form

    ''' <summary>
    ''' Items are added only by Boton, in the order the constructor calls it, so the toolbar order
    ''' and the order returned by AccionesCompactas always match; hiding the strip leaves the action
    ''' list intact.
    ''' </summary>
    Private ReadOnly barra As New ToolStrip() With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden,
        .ImageScalingSize = New Size(26, 26), .Padding = New Padding(6, 2, 6, 2)}
    Private ReadOnly barraEstado As New StatusStrip()
    ''' <summary>
    ''' Spring makes the label take the free width of the status strip; PintarTurno rewrites its
    ''' text after every toolbar action.
    ''' </summary>
    Private ReadOnly lblTurno As New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}

    ''' <summary>
    ''' Each Boton call below both adds a toolbar button and records an AccionCaja, and skips both
    ''' when its permission is False. angostas starts False, so only the actions added after the
    ''' separator carry Angosto = True.
    ''' </summary>
    Public Sub New()
        Text = "TELTAREL - Caja (" & Sesion.NombreUsuarioActual & ")"
        WindowState = FormWindowState.Maximized
        IsMdiContainer = True
        barra.BackColor = TemaVisual.Primario
        ' Merma shows with either permission; RegistrarMerma checks the same two permissions again
        ' to decide what the inventory window allows.
        Dim mermaOk = Sesion.TienePermiso("invMerma") OrElse Sesion.TienePermiso("invMovimiento")
        Boton("Vender", Sesion.TienePermiso("posVenta"), Sub() AbrirVenta())
        Boton("Depósitos y retiros", Sesion.TienePermiso("posCajaMovimiento"), Sub() DepositoRetiro(Nothing, EventArgs.Empty))
        Boton("Merma", mermaOk, Sub() RegistrarMerma(Nothing, EventArgs.Empty))
        Boton("Cobros", Sesion.TienePermiso("posCajaCobros"), Sub() AbrirCobros())
        Boton("Pago proveedor", Sesion.TienePermiso("posCajaPagoProveedores"), Sub() AbrirPagoProveedores())
        Boton("Compras", Sesion.TienePermiso("cxpCompra"), Sub() AbrirCompras())
        Boton("Precios", Sesion.TienePermiso("posArticulos"), Sub() AbrirPrecios())
        Boton("Existencias", Sesion.TienePermiso("invExistenciasGrupo"), Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Me, 0, ""))
        Boton("Traspasos", Sesion.TienePermiso("invTraspasoAlmacen"), Sub() TraspasosCajaForm.Abrir(Me, False))
        Boton("Cerrar caja", Sesion.TienePermiso("posCaja"), Sub() CerrarCaja(Nothing, EventArgs.Empty))
        ' The separator goes only into the toolbar; the AccionCaja list has no entry for it, and
        ' the Angosto flag is what marks the split there.
        barra.Items.Add(New ToolStripSeparator())
        ' Lo que sigue al separador es del sistema, no de la caja: en la barra compacta va angosto.
        angostas = True
        ' Always shown: this item and Salir take True instead of a permission.
        Boton("Actualizar sistema", True, Sub() ActualizacionDisponibleForm.RevisarAPeticion(Me))
        Boton("Salir", True, Sub() Close())
        barraEstado.Items.Add(lblTurno)
        Controls.Add(barraEstado)
        Controls.Add(barra)
        TemaVisual.AplicarTema(Me)
        ' Runs after the window is first shown: the status label is filled, then the sale is
        ' opened inside this MDI container, or the existing one is brought forward.
        AddHandler Shown, Sub()
                              PintarTurno()
                              AbrirVenta()
                          End Sub
    End Sub

    ''' <summary>Un boton de la barra como accion que la venta tactil pone en su propia linea.</summary>
    Public Class AccionCaja
        ''' <summary>
        ''' Caption of the action; Boton also copies it into Ayuda.
        ''' </summary>
        Public Property Texto As String
        Public Property Ayuda As String
        Public Property Ejecutar As Action
        ''' <summary>
        ''' Copied from angostas when Boton runs, so it is True only for the actions added after the
        ''' separator.
        ''' </summary>
        Public Property Angosto As Boolean
    End Class

    ''' <summary>
    ''' Shared between the toolbar and the touch sale: both run the same wrapped delegates, so an
    ''' action behaves the same from either place.
    ''' </summary>
    Private ReadOnly acciones As New List(Of AccionCaja)
    Private angostas As Boolean

    ''' <summary>La venta tactil ocupa toda la ventana y lleva las acciones: la barra se esconde.</summary>
    Public Sub UsarBarraCompacta()
        ' Only the strip is hidden; the actions stay reachable through AccionesCompactas.
        barra.Visible = False
    End Sub

    ''' <summary>Las acciones de la barra, en su orden, para la linea de acciones de la venta tactil.</summary>
    Public Function AccionesCompactas() As List(Of AccionCaja)
        ' Returns the field's own list instance, not a copy, so any change the caller makes to it
        ' also shows up here.
        Return acciones
    End Function

    ''' <summary>
    ''' Wraps the action so the turn label is repainted after it runs. If the action throws,
    ''' PintarTurno is not reached. A hidden (False) permission adds neither the button nor the
    ''' AccionCaja.
    ''' </summary>
    Private Sub Boton(texto As String, visible As Boolean, accion As Action)
        If Not visible Then Return
        acciones.Add(New AccionCaja With {.Texto = texto, .Ayuda = texto, .Angosto = angostas,
                                          .Ejecutar = Sub()
                                                          accion()
                                                          PintarTurno()
                                                      End Sub})
        Dim b As New ToolStripButton(texto) With {.ForeColor = Color.White, .Image = IconosPos.CrearIconoTexto(texto, 26),
            .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText, .TextImageRelation = TextImageRelation.ImageAboveText}
        AddHandler b.Click, Sub()
                                accion()
                                PintarTurno()
                            End Sub
        barra.Items.Add(b)
    End Sub

    ''' <summary>
    ''' Returns Nothing both when the user has no open session in the main branch and when the query
    ''' fails; in the failure case a warning is shown first, and callers then handle it like "no
    ''' open cash register".
    ''' </summary>
    Private Function TurnoPropio() As CajaSesionDTO
        Try
            Return ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el turno de la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries the API on its own and swallows any error, leaving just the user name, so a failed
    ''' status refresh never interrupts the action that ran before it.
    ''' </summary>
    Private Sub PintarTurno()
        Try
            Dim turno = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            lblTurno.Text = If(turno Is Nothing, "Sin caja abierta", "Caja abierta") & "  ·  " & Sesion.NombreUsuarioActual
        Catch
            lblTurno.Text = Sesion.NombreUsuarioActual
        End Try
    End Sub

    ''' <summary>La venta del turno, dentro de esta ventana (si no hay turno, ofrece abrirlo).</summary>
    Private Sub AbrirVenta()
        ' Both the classic and the touch sale count as "the sale": if either is already an MDI
        ' child it is activated instead of opening a second one.
        If MdiChildren.Any(Function(f) TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm) Then
            MdiChildren.First(Function(f) TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm).Activate()
            Return
        End If
        ' No sale child yet: opening it, including offering to start a turn, is left to SesionUI.
        SesionUI.AbrirPuntoDeVentaEnMdi(Me)
    End Sub

    Private Sub DepositoRetiro(sender As Object, e As EventArgs)
        ' Deposits and withdrawals need the user's own open turn, which is handed to the movement
        ' dialog.
        Dim turno = TurnoPropio()
        If turno Is Nothing Then
            MessageBox.Show("No tienes una caja abierta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Modal over this window; the Using block disposes the dialog after it closes.
        Using f As New CajaMovimientoForm(turno)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub RegistrarMerma(sender As Object, e As EventArgs)
        ' Passes four flags: merma, inverse merma (each also allowed by invMovimiento), warehouse
        ' transfer, and whatever PuedeFisico reports.
        InventariosCajaForm.Abrir(Me, Sesion.TienePermiso("invMerma") OrElse Sesion.TienePermiso("invMovimiento"),
                                  Sesion.TienePermiso("invMermaInversa") OrElse Sesion.TienePermiso("invMovimiento"),
                                  Sesion.TienePermiso("invTraspasoAlmacen"), InventariosCajaForm.PuedeFisico())
    End Sub

    Private Sub AbrirCobros()
        ' Uses its own session query for collections instead of TurnoPropio, with no local error
        ' handling or null check, and passes the result straight to CobrosForm.
        Dim turno = ClienteApi.ObtenerSesionAbiertaParaCobranza(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using f As New CobrosForm(turno, True)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPagoProveedores()
        ' Same pattern as Cobros, with the supplier-payment variant of the session query.
        Dim turno = ClienteApi.ObtenerSesionAbiertaParaPagoProveedores(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Using f As New PagoProveedorCajaForm(turno)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Two lookups: the user's turn, then that turn's register in the branch list matched by
    ''' CajaId. With no turn, no CajaId or no match, caja stays Nothing and the purchase is opened
    ''' without a turn. Only a failure reading the register list cancels the whole action.
    ''' </summary>
    Private Sub AbrirCompras()
        Dim turno = TurnoPropio()
        Dim caja As CajaResumenDTO = Nothing
        Try
            If turno IsNot Nothing AndAlso turno.CajaId.HasValue Then
                caja = ClienteApi.ObtenerCajasSucursal(Sesion.SucursalPrincipalID).FirstOrDefault(Function(x) x.Id = turno.CajaId.Value)
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Solo una caja que acepta compras liga la compra a su turno y a su tipo de compra.
        Dim aceptaCompras = caja IsNot Nothing AndAlso caja.AceptaCompras
        ' Example: turn 57 on a register with AceptaCompras = True and CompraTipo "X" opens
        ' CompraTactilForm(57, "X", …); any other case opens it with (Nothing, "CE0104"). The last
        ' argument lets the purchase screen use article permissions.
        Using f As New CompraTactilForm(If(aceptaCompras, CType(turno.Id, Long?), Nothing), If(aceptaCompras, caja.CompraTipo, "CE0104"), Nothing, Sesion.TienePermiso("posArticulos"))
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AbrirPrecios()
        Dim idArticulo As Integer
        ' Article search for picking the item whose prices are shown.
        Using buscador As New BuscarArticuloForm("", Nothing, False, False, False, False)
            ' Cancel, or a non-positive id, ends here; the id is kept in a local so the search
            ' dialog can be disposed before the prices window opens.
            If buscador.ShowDialog(Me) <> DialogResult.OK OrElse buscador.SelectedArticuloId <= 0 Then Exit Sub
            idArticulo = buscador.SelectedArticuloId
        End Using
        ' Prices are shown for the chosen article in the user's main branch.
        Using f As New PreciosArticuloCajaForm(idArticulo, Sesion.SucursalPrincipalID)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CerrarCaja(sender As Object, e As EventArgs)
        Dim turno = TurnoPropio()
        If turno Is Nothing Then
            MessageBox.Show("No tienes una caja abierta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' La venta se cierra antes del corte, para que no quede un ticket a medias.
        For Each f In MdiChildren.Where(Function(x) TypeOf x Is VentaForm OrElse TypeOf x Is VentaTactilForm).ToList()
            f.Close()
        Next
        ' After closing the sale, the closing dialog gets the same turn read before; only an OK
        ' result shows the confirmation. Boton's wrapper then repaints the label.
        Using f As New CajaCierreForm(turno, False)
            If f.ShowDialog(Me) = DialogResult.OK Then
                MessageBox.Show("Caja cerrada correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

End Class
