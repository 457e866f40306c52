''' <summary>
''' Catalogo general de proveedores con saldos y fechas al alcance. Desde aqui se abren
''' el estado de cuenta, el pago y el cargo del proveedor elegido, y se aplican las
''' acciones masivas (suspender, eliminar) sobre los seleccionados.
''' </summary>
Public Class CatalogoProveedoresForm
    Inherits Form

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True, .TextAlign = ContentAlignment.MiddleRight}

    Public Sub New()
        Text = "Catalogo general de proveedores"
        ' The form opens at 1100x650 and Construir sizes the action row and grid from that client
        ' size. Once the form is shown it is maximized, and the anchors stretch those controls to
        ' the larger window.
        Width = 1100
        Height = 650

        ' The column set is declared on the grid before Construir and the first Buscar run, so it
        ' is already in place when the catalog table is first bound. The first twelve columns use
        ' ColumnaVisible and the rest use ColumnaOpcional.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 100),
            SelectorColumnasGrid.ColumnaVisible("nombre", "Nombre", 300),
            SelectorColumnasGrid.ColumnaVisible("rfc", "RFC", 130),
            SelectorColumnasGrid.ColumnaVisible("agente", "Agente", 130),
            SelectorColumnasGrid.ColumnaVisible("telefono", "Telefono", 110),
            SelectorColumnasGrid.ColumnaVisible("email", "Email", 200),
            SelectorColumnasGrid.ColumnaVisible("poblacion", "Poblacion", 130),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 110),
            SelectorColumnasGrid.ColumnaVisible("activo", "Activo", 55),
            SelectorColumnasGrid.ColumnaVisible("saldo_total", "Saldo total", 110),
            SelectorColumnasGrid.ColumnaVisible("saldo_a_favor", "Anticipo a favor", 110),
            SelectorColumnasGrid.ColumnaVisible("fecha_ultimo_pago", "Ultimo pago", 110),
            SelectorColumnasGrid.ColumnaOpcional("razon_social", "Razon social (SAT)", 260),
            SelectorColumnasGrid.ColumnaOpcional("cp_fiscal", "CP fiscal", 75),
            SelectorColumnasGrid.ColumnaOpcional("direccion", "Direccion", 220),
            SelectorColumnasGrid.ColumnaOpcional("codigo_postal", "CP", 60),
            SelectorColumnasGrid.ColumnaOpcional("telefono2", "Telefono 2", 110),
            SelectorColumnasGrid.ColumnaOpcional("limite_credito", "Limite de credito", 110),
            SelectorColumnasGrid.ColumnaOpcional("plazo_credito_dias", "Dias de credito", 90),
            SelectorColumnasGrid.ColumnaOpcional("credito_disponible", "Credito disponible", 115),
            SelectorColumnasGrid.ColumnaOpcional("bloqueado", "Compra bloqueada", 105),
            SelectorColumnasGrid.ColumnaOpcional("maquilador", "Maquilador", 80),
            SelectorColumnasGrid.ColumnaOpcional("transportista", "Transportista", 90),
            SelectorColumnasGrid.ColumnaOpcional("nacionalidad", "Nacionalidad", 95),
            SelectorColumnasGrid.ColumnaOpcional("fecha_alta", "Alta", 85))

        ' Construir must run before Buscar because Buscar reads txtFiltro.Text and binds the grid,
        ' both of which Construir sets up. Buscar comes before TemaVisual.AplicarTema so the theme
        ' is applied after every control exists. Buscar is then handed to CambiosEnVivo.Vincular
        ' as the reload routine.
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Buscar, Nothing)
        AddHandler Shown, Sub() WindowState = FormWindowState.Maximized
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (codigo, nombre o RFC)", .Left = 15, .Top = 15, .Width = 300,
                                       .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        txtFiltro.SetBounds(15, 39, 480, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(txtFiltro)
        ' modBusquedaDinamica receives the filter box, the grid and Buscar, so the search is wired
        ' to the same reload routine used everywhere else on this form.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        ' The label sits at top 118, between the action row (top 72, height 42) and the grid at
        ' top 140.
        lblConteo.SetBounds(15, 118, 400, 20)
        lblConteo.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(lblConteo)

        ' VB identifiers are case-insensitive, so the local filaAcciones hides the method of the
        ' same name. Writing Me. makes this line call the method instead of the variable.
        Dim filaAcciones = Me.FilaAcciones()
        ' Each button's visibility comes from Sesion.TienePermiso, so a button is hidden rather
        ' than disabled when the session lacks that permission. The two bulk buttons pass True and
        ' are always shown.
        BotonDeFila(filaAcciones, "Estado de cuenta", Sesion.TienePermiso("cxpEstadoCuenta"),
                    Sub() AbrirMovimientos(Nothing, EventArgs.Empty))
        BotonDeFila(filaAcciones, "Pagar", Sesion.TienePermiso("cxpPago"),
                    Sub() AbrirCuenta("pagar"), principal:=True)
        BotonDeFila(filaAcciones, "Agregar cargo", Sesion.TienePermiso("cxpCargo"),
                    Sub() AbrirCuenta("cargo"))
        BotonDeFila(filaAcciones, "Nuevo", Sesion.TienePermiso("posProveedores"),
                    Sub() SesionUI.AbrirFormularioConPermiso("posProveedores", New ProveedoresForm(Nothing, Nothing), MdiParent))
        BotonDeFila(filaAcciones, "Suspender seleccionados", True, Sub() DesactivarSeleccionados(Nothing, EventArgs.Empty))
        BotonDeFila(filaAcciones, "Eliminar seleccionados", True, Sub() EliminarSeleccionados(Nothing, EventArgs.Empty))

        ' The grid is placed from the current ClientSize: left and right margins of 15, top 140,
        ' and a height of ClientSize minus 155 that leaves a 15-pixel bottom gap. The four-side
        ' anchor keeps those margins when the window resizes.
        grid.SetBounds(15, 140, ClientSize.Width - 30, ClientSize.Height - 155)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        ' A double click and the Enter key both go to AbrirProveedor, so both open the proveedor
        ' under CurrentRow.
        AddHandler grid.CellDoubleClick, AddressOf AbrirProveedor
        AddHandler grid.KeyDown, AddressOf GridKeyDown
    End Sub

    Private Function FilaAcciones() As FlowLayoutPanel
        Dim fila As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        fila.SetBounds(15, 72, ClientSize.Width - 30, 42)
        fila.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(fila)
        Return fila
    End Function

    Private Shared Function BotonDeFila(fila As FlowLayoutPanel, texto As String, visible As Boolean, alClic As Action,
                                        Optional principal As Boolean = False) As Button
        ' Buttons size themselves to their text but never shrink below 110x34. When principal is
        ' True the button gets a green background with white text.
        Dim boton As New Button() With {.Text = texto, .AutoSize = True,
                                        .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimumSize = New Size(110, 34),
                                        .Padding = New Padding(6, 0, 6, 0), .Margin = New Padding(0, 2, 8, 2), .Visible = visible}
        If principal Then
            boton.BackColor = Color.FromArgb(39, 174, 96)
            boton.ForeColor = Color.White
        End If
        ' The handler ignores sender and e and simply invokes the Action passed in, so each caller
        ' only needs a parameterless lambda.
        AddHandler boton.Click, Sub(sender, e) alClic.Invoke()
        fila.Controls.Add(boton)
        Return boton
    End Function

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then AbrirProveedor(sender, e)
    End Sub

    Private Sub Buscar()
        ' The filter is trimmed before being sent, so a filter of only spaces searches the same as
        ' an empty one. Each call replaces the grid's DataSource with a fresh table.
        Dim dtProv = ClienteApi.ObtenerCatalogoProveedores(txtFiltro.Text.Trim())
        grid.DataSource = dtProv
        ' The id column stays in the bound table but is hidden. The other methods still read it
        ' through Cells("id").
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        ' DBNull balances count as zero. For example, rows with saldo_total 1500.50, null and 200
        ' give a total of 1700.50. The count comes from grid rows, while the sum comes from the
        ' bound table.
        Dim deudaTotal As Decimal = dtProv.AsEnumerable().Sum(Function(r) If(r.IsNull("saldo_total"), 0D, Convert.ToDecimal(r("saldo_total"))))
        lblConteo.Text = grid.Rows.Count & " proveedor(es)  ·  Deuda total: $" & FormatoPos.Moneda(deudaTotal)
    End Sub

    Private Sub AbrirProveedor(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The MDI parent is read into ventana before Close, so the proveedor form opens under the
        ' same parent this catalog had while it was still open.
        Dim idProveedor = CInt(grid.CurrentRow.Cells("id").Value)
        Dim ventana = MdiParent
        Close()
        SesionUI.AbrirFormularioConPermiso("posProveedores", New ProveedoresForm(idProveedor, Nothing), ventana)
    End Sub

    Private Sub AbrirMovimientos(sender As Object, e As EventArgs)
        Dim idProveedor = ProveedorElegido()
        ' ProveedorElegido returns 0 when no row is current and has already shown its message, so
        ' this method just returns.
        If idProveedor = 0 Then Return
        SesionUI.AbrirFormularioConPermiso("cxpEstadoCuenta", New EstadoCuentaProveedorForm(idProveedor), MdiParent)
    End Sub

    Private Sub AbrirCuenta(que As String)
        Dim idProveedor = ProveedorElegido()
        If idProveedor = 0 Then Return
        If que = "pagar" Then
            ' Any value of que other than "pagar" opens the cargo form. The typed Nothing makes
            ' the second argument an IEnumerable(Of Long).
            SesionUI.AbrirFormularioConPermiso("cxpPago", New PagoProveedorForm(idProveedor, CType(Nothing, IEnumerable(Of Long))), MdiParent)
        Else
            SesionUI.AbrirFormularioConPermiso("cxpCargo", New CargoForm(FamiliaCobranza.Cuentaporpagar, idProveedor), MdiParent)
        End If
    End Sub

    ''' <summary>
    ''' This uses the focused CurrentRow, not the multi-row selection, so single-proveedor actions
    ''' act on one row even when several rows are selected. A result of 0 means no row was chosen.
    ''' </summary>
    Private Function ProveedorElegido() As Integer
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Elige un proveedor de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        Return CInt(grid.CurrentRow.Cells("id").Value)
    End Function

    ''' <summary>
    ''' The bulk actions take their ids from every selected row, without repeats. The result is an
    ''' empty list when nothing is selected.
    ''' </summary>
    Private Function IdsSeleccionados() As List(Of Integer)
        Return grid.SelectedRows.Cast(Of DataGridViewRow)().
            Where(Function(r) Not r.IsNewRow).
            Select(Function(r) CInt(r.Cells("id").Value)).
            Distinct().
            ToList()
    End Function

    Private Sub DesactivarSeleccionados(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona al menos un proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Button2 (No) is the default button, so pressing Enter on this prompt cancels the
        ' suspension.
        Dim c = MessageBox.Show($"¿Suspender los {ids.Count} proveedor(es) seleccionados?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If c <> DialogResult.Yes Then Return
        ' All ids go in one batch call, and the log gets a single entry whose key lists the ids
        ' joined by commas, for example "4,9,12".
        ClienteApi.DesactivarLote("cat_proveedores", ids, "")
        ClienteApi.RegistrarBitacora("DESACTIVAR_LOTE", "proveedores", String.Join(",", ids), ids.Count & " proveedor(es) desactivados por lote")
        MessageBox.Show($"{ids.Count} proveedor(es) suspendidos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Buscar()
    End Sub

    Private Sub EliminarSeleccionados(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona al menos un proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim c = MessageBox.Show($"¿Eliminar los {ids.Count} proveedor(es) seleccionados?" & Environment.NewLine &
                                "Los que tengan compras o saldos relacionados se desactivaran en vez de eliminarse.",
                                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If c <> DialogResult.Yes Then Return
        Dim eliminados = 0 : Dim suspendidos = 0
        ' Each proveedor is handled by its own call. EliminarOBaja returns True when the record
        ' was deleted and False when it was deactivated instead, and that result picks both the
        ' log action and the counter.
        For Each idProveedor In ids
            Dim total = ClienteApi.EliminarOBaja("cat_proveedores", idProveedor, "")
            ClienteApi.RegistrarBitacora(If(total, "ELIMINAR", "DESACTIVAR"), "proveedores", idProveedor, "Eliminacion por lote")
            If total Then eliminados += 1 Else suspendidos += 1
        Next
        Dim mensaje = $"{eliminados} proveedor(es) eliminados."
        ' Example: with 5 ids where 3 calls return True, the message reads "3 proveedor(es)
        ' eliminados." followed by a second line about the 2 that were deactivated. That second
        ' line is added only when suspendidos is greater than zero.
        If suspendidos > 0 Then mensaje &= Environment.NewLine & $"{suspendidos} tenian compras o saldos relacionados y se desactivaron en su lugar."
        MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The catalog is reloaded only after the summary message is dismissed, so the grid shows
        ' the new state and the label shows the new total debt.
        Buscar()
    End Sub

End Class
